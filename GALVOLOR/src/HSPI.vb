' Implements the plug-in object that the host application calls for an irrigation controller: it
' starts up, answers status queries, serves web pages and shuts down, while nearly all working
' state lives in the shared GlobalData and RTData modules. The startup path expected here is
' RegisterCallback, then RegisterCallback1 and RegisterCallback2, then InitIO. These set globals,
' paths and licence state, prepare folders, read the ini file, set up the database and name
' tables, create the event handler and hardware links, and register per-device pages. Browser
' requests arrive through ControlSystemsAsp, which maps a Page value to a page builder, and
' SelectMenu opens the same pages in an external browser. ShutdownIO stops hardware, saves state
' and releases the shared objects, while many remaining members return fixed answers or have empty
' bodies to fill out the interface the host calls.
Imports System.IO

<System.Serializable()> Public Class HSPI
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Program name passed through ShellExecute and LaunchBrowser to Process.Start whenever
    ''' SelectMenu opens a page URL.
    ''' </summary>
    Private Const IE As String = "Iexplore"
    ''' <summary>
    ''' Set to Now each time VideoAsp receives a parent path; for the next 180 seconds the status
    ''' string built by VideoAsp reports both skip values as 2 instead of reading the devices.
    ''' </summary>
    Private dLoadTime As DateTime
    ''' <summary>
    ''' Guards menu and page registration in RegisterCallback2 so it happens at most once per
    ''' registration; RegisterCallback1 clears it just before the second stage runs.
    ''' </summary>
    Private bRegisteredWithHS As Boolean
    ''' <summary>
    ''' Returned unchanged by Capabilities as the device control capability mask.
    ''' </summary>
    Const CA_IO As Int16 = 4
    ''' <summary>
    ''' Fixed sizes reported to the host: 25 keys here, 10 devices and 1 zone below; nothing in this
    ''' class reads them back.
    ''' </summary>
    ReadOnly Property MaxKeys() As Int16
        Get
            MaxKeys = 25
        End Get
    End Property
    ReadOnly Property MaxDevices() As Int16
        Get
            MaxDevices = 10
        End Get
    End Property
    ''' <summary>
    ''' Tells the host there is an options page; ConfigIO answers an options request by opening the
    ''' Other setup page.
    ''' </summary>
    ReadOnly Property HasOptions() As Boolean
        Get
            HasOptions = True
        End Get
    End Property
    ''' <summary>
    ''' Agrees with IRMatchSupport, which also answers True, although IsMatchable returns False for
    ''' every key.
    ''' </summary>
    Public ReadOnly Property SupportsIRMatch() As Boolean
        Get
            SupportsIRMatch = True
        End Get
    End Property
    ReadOnly Property MaxZones() As Int16
        Get
            MaxZones = 1
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Version = My.Application.Info.Version.Major & "." _
                        & My.Application.Info.Version.Minor & "." _
                        & My.Application.Info.Version.Revision
        End Get
    End Property
    ''' <summary>
    ''' The trace level set by the host is discarded; RegisterCallback1 resets the three
    ''' GlobalData.gTrace slots independently of it.
    ''' </summary>
    WriteOnly Property Trace() As Int16
        Set(ByVal value As Int16)
        End Set
    End Property
    ' ====================================================================================
    ' Next zone to be watered in an area (0 = first over all areas)
    ' ====================================================================================
    Default Public ReadOnly Property NextSprinklerZone(ByVal jArea As Short) As String
        Get
            ' Default property, so an index on the plug-in object reads it. Each call rebuilds the
            ' shared RTData.rtsAreaNextZone array and then returns one entry: jArea 0 gives the
            ' first qualifying zone over all areas, other values index the per-area array.
            ' Out-of-range areas, setup versions 0 and 1 and any exception give an empty string.
            Dim iArea As Short
            Dim iZone As Short
            Dim sFirst As String
20:
            Dim dNextTime(RTData.rtsAreaNextZone.Length - 1) As DateTime
            Try
30:
40:
                ' Setup versions 0 and 1 report no next zone; CurrentSprinklerZone,
                ' PreviousSprinklerZone, ForceNewDay and SetManualControl make the same version
                ' check.
                If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then Return ""
70:
80:
                sFirst = ""
90:
                ' The shared per-area results are cleared first so an area with no qualifying zone
                ' ends up empty instead of keeping the answer from an earlier call.
                For iArea = 0 To RTData.rtsAreaNextZone.Length - 1
100:
                    RTData.rtsAreaNextZone(iArea) = ""
110:
                Next
120:
                ' Zones are walked in index order and the first qualifying zone per area wins.
                ' Example: zones 0, 1 and 2 in areas 1, 0 and 1, all flagged and off, leave area 1
                ' with zone 0's code, area 0 with zone 1's code, and sFirst with zone 0's code.
                For iZone = 0 To RTData.rtiZoneUbound
130:
                    iArea = RTData.rtiZoneArea(iZone)
140:
                    ' A negative area number leaves the zone out of the search entirely.
                    If iArea >= 0 Then
150:
                        ' A zone qualifies only while rtbZoneToBeWatered is set for it and the
                        ' host reports its device as off, so a zone whose device is on is passed
                        ' over.
                        If RTData.rtbZoneToBeWatered(iZone) And GlobalData.hs.isOff(RTData.rtsZoneDeviceCode(iZone)) Then
160:
                            ' Later qualifying zones in an area already filled leave the entry
                            ' alone; the overall first zone always lands in an empty area, so
                            ' sFirst is set from it.
                            If RTData.rtsAreaNextZone(iArea) = "" Then
170:
                                If sFirst = "" Then
180:
                                    sFirst = RTData.rtsZoneDeviceCode(iZone)
190:
                                End If
200:
                                RTData.rtsAreaNextZone(iArea) = RTData.rtsZoneDeviceCode(iZone)
210:
                            End If
220:
                        End If
230:
                    End If
240:
                Next
250:
                ' Area 0 stands for all areas here and returns the overall first zone found by the
                ' walk.
                If jArea = 0 Then
260:
                    Return sFirst
                End If
280:
                ' The bounds check turns an unknown area number into the empty result below
                ' instead of an index exception.
                If jArea >= LBound(RTData.rtsAreaNextZone) And jArea <= RTData.rtsAreaNextZone.Length - 1 Then
290:
                    Return RTData.rtsAreaNextZone(jArea)
                End If
                Return ""
            Catch ex As Exception
330:
                ' Errors go to the host log under this property's name and reach the caller as no
                ' zone.
                Common.hsWritelogEx("dalraTo", "NextSprinklerZone", ex.Message)
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Area 0 yields the most recently changed device across RTData.rtsAreaCurrentZone, through
    ''' Latest; other areas read their own entry.
    ''' </summary>
    Public ReadOnly Property CurrentSprinklerZone(ByVal iArea As Short) As String
        Get
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                Return ""
            Else
                Return Latest(RTData.rtsAreaCurrentZone, iArea)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as CurrentSprinklerZone, applied to RTData.rtsAreaLastZone.
    ''' </summary>
    Public ReadOnly Property PreviousSprinklerZone(ByVal iArea As Short) As String
        Get
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                Return ""
            Else
                Return Latest(RTData.rtsAreaLastZone, iArea)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resets values RegisterCallback1 reads later: an empty parent path lets the startup path
    ''' choose the root folder, access level 2 is what AccessLevel returns, and the licence flag
    ''' starts false until a registration or licence check sets it.
    ''' </summary>
    Public Sub New()
        GlobalData.gParentPath = ""
        GlobalData.gAccessLevel = 2
        RTData.rtbHSLicenseVerified = False
    End Sub
    ''' <summary>
    ''' RegisterCallback1 substitutes "dalraTo" when this name is empty.
    ''' </summary>
    Public Sub Parent(ByVal sParent As String)
        ' Stored as the parent name used in old-style menu registration and in the root path
        ' choice in RegisterCallback1.
        GlobalData.gParent = sParent
    End Sub
    Public Sub HSEvent(ByVal parms() As Object)
        ' Host events go straight to the handler object InitIO creates; ShutdownIO sets it to
        ' Nothing, so this expects to be called between those two.
        RTData.oCommAndTimer.HSEvent(parms)
    End Sub
    ''' <summary>
    ''' Host entry point for startup. If RegisterCallback1 throws with the host's object, the call
    ''' is repeated with Nothing; TypeName then returns Nothing, so GlobalData.oHS and the callback
    ''' are both left empty and startup continues without the host interface.
    ''' </summary>
    Public Function RegisterCallback(ByRef frm As Object) As Object
        Try
            RegisterCallback = RegisterCallback1(frm)
        Catch ex As Exception
            Return RegisterCallback1(Nothing)
        End Try

    End Function

    Public Function RegisterCallback1(ByRef frm As Object) As Object

        Try

            ' Clears the exit and restart requests and the three trace slots so a repeated
            ' registration starts from a known state.
            RTData.rtbExit = False
            RTData.rtbRestart = False
            GlobalData.gTrace(0) = ""
            GlobalData.gTrace(1) = ""
            GlobalData.gTrace(2) = ""

            ' The tray setup form is kept as callback only; GlobalData.oHS is left empty for it
            ' because it is not a host interface.
            If TypeName(frm) <> "dalraToTraySetup" Then
                GlobalData.oHS = frm
            Else
                GlobalData.oHS = Nothing
            End If
            GlobalData.callback = frm

50:
            ' Publishes this instance through GlobalData.oMe for code outside the class;
            ' ShutdownIO clears it as its last step.
            GlobalData.oMe = Me
60:
            bRegisteredWithHS = False
70:

            ' The IO, X10 and IR enabled flags start false here and are set true by InitIO,
            ' InitX10 and InitIR.
            GlobalData.gIOEnabled = False
80:
            GlobalData.gX10Enabled = False
90:
            GlobalData.gIREnabled = False
            ' Marks initialisation as in progress for other modules and gives setup a fresh Sync
            ' object.
            RTData.rtbInitializationActive = True
            GlobalData.gSetupSync = New Sync()
100:
            RTData.rtbHWInitialized = False
            ' A socket timeout from 1 to 49,999 is turned into -1, while -1, 0 and values of
            ' 50,000 or more are kept. VideoAsp only writes -1, 50,000 or a multiple of 10,000 of
            ' at least 50,000, so a timeout it set survives re-registration.
            If (RTData.rtiSocketTimeout > 0) And (RTData.rtiSocketTimeout < 50000) Then RTData.rtiSocketTimeout = -1

110:
            ' Default name used when Parent was not called or was given an empty string.
            If GlobalData.gParent = "" Then
120:
                GlobalData.gParent = "dalraTo"
130:
            End If

            ' Check the version of the parent to see if we are running from a service
            ' Get the asp version that we will be using for the links in all pages
            RTData.gTypename = TypeName(GlobalData.callback).ToLower
            ' Standalone detection by the caller's lower-cased type name: a name containing
            ' service, or exactly dalratotraysetup or monitor, means the plug-in runs outside the
            ' host. The form name check below is a further test when neither matches.
            RTData.rtbParentIsStandAlone = InStr(1, RTData.gTypename, "service", CompareMethod.Text) > 0
            If Not RTData.rtbParentIsStandAlone Then
                ' Not standalone, but RTData.gTypename changes with new versions of Homeseer
                RTData.rtbParentIsStandAlone = RTData.gTypename = "dalratotraysetup" Or RTData.gTypename = "monitor"
            End If

            RTData.rtbTrialButtonPressed = False
            If Not RTData.rtbParentIsStandAlone Then
                Try

140:
                    ' Late-bound read of frm.name; a caller without that member throws, the
                    ' exception is swallowed and the flag stays false.
                    RTData.rtbParentIsStandAlone = (frm.name = "SprinklerForm")

                Catch ex As Exception

                End Try

            End If

            ' Culture test: 13/1/2000 only parses as a date when the current culture reads the day
            ' before the month, since 13 cannot be a month. Those cultures get 24-hour time
            ' formats; the others get 12-hour formats with AM/PM.
            If IsDate("13/1/2000") Then
                GlobalData.gTimeFormat = "H:mm"
                GlobalData.gTimeSecondsFormat = "H:mm:ss"
            Else
                GlobalData.gTimeFormat = "h:mm tt"
                GlobalData.gTimeSecondsFormat = "h:mm:ss tt"
            End If
270:
            GlobalData.gSpeechLoaded = False
            RTData.rtbRain8NetSendBusy = False
            ' RealTime is created before the branch below because either branch may call
            ' InitTimers on it.
            RTData.oRealTimeClass = New RealTime
280:

            ' Standalone runs have no host interface, so both host version flags are cleared and
            ' the timers start at once.
            If RTData.rtbParentIsStandAlone Then
290:
                ' If running piece by piece
                GlobalData.HS2 = False
                GlobalData.HS3 = False
                ' Set timered events - they use themselves to reinitialize so they only need to be called once
                RTData.oRealTimeClass.InitTimers()
300:
            Else
                Try
                    ' The host version picks the API style. The first three characters are read as
                    ' a number, so a version starting 3.0 gives 3 > 2.5 and sets HS3, while one
                    ' starting 2.5 does not. If the call throws, HS3 keeps its previous value.
                    Dim sVersion As String = GlobalData.oHS.version
                    GlobalData.HS3 = (Val(sVersion.Substring(0, 3)) > 2.5)
                Catch ex As Exception

                End Try
                If Not GlobalData.HS3 Then
310:
                    ' Older hosts supply the real interface through GetHSIface; HS2 is then true
                    ' when the leading digit of its version exceeds 1, so a 2.x interface sets it.
                    GlobalData.oHS = frm.GetHSIface
320:
                    GlobalData.HS2 = Val(GlobalData.oHS.version.Substring(0, 1)) > 1
                Else
                    GlobalData.HS2 = False
                    ' Newer hosts get plain cell and header class names for the tables in
                    ' generated pages.
                    GlobalData.TABLEROWEVEN = "tablecell"
                    GlobalData.TABLEROWODD = "tablecell"
                    GlobalData.TABLEHEADER = "tableheader"
                End If
                ' get the ssl port, if any
                GlobalData.gSSLPort = GlobalData.oHS.getIniSetting("Settings", "gWebSvrSSLPort", "", "settings.ini")
                ' Host runs use backslash paths and are not a service; VideoAsp may change both
                ' when it receives a parent path.
                GlobalData.Slash = "\"
                RTData.rtbService = False
                GlobalData.gSprinklerLinks = "dalraTo" & GlobalData.Slash & "branelorSprinkler_links.htm"
330:
                Common.CheckLicensedVersion()
                ' A licence starts the timers in DefineVersion; unlicensed, they are started here so
                ' that Timer1 retries the licence check every 5 s.
                If Not RTData.rtbHSLicenseVerified Then RTData.oRealTimeClass.InitTimers()
340:
            End If

350:
            ' Cleared so that the next InitIO performs its one-time per-device page registration
            ' before setting it true again.
            GlobalData.gInitComplete = False
360:
            ' Set some default global variables needed for HTML page
            ' Get the directory that Homeseer is running in - used for icon file access
            GlobalData.gHomeseerPath = My.Application.Info.DirectoryPath
370:

            ' An explicit parent path wins. Because gParent was given a default above, the
            ' StartupPath branch is taken whenever gParentPath is empty.
            If GlobalData.gParentPath <> "" Then
                ' Parent Path set from an interface running on a webhole
380:
                GlobalData.gHomeseerPath = GlobalData.gParentPath
390:
            ElseIf GlobalData.gParent <> "" Then ' is there a caller set 
                GlobalData.gHomeseerPath = Common.StartupPath()
            End If
            ' Data files share the root chosen above; the id file path and every folder prepared
            ' below are built from it.
            GlobalData.gDataPath = GlobalData.gHomeseerPath
            ' Twips per pixel is the reciprocal of the pixel size of one twip.
            GlobalData.gTwipsPerPixel = 1 / Graphics.TwipsToPixels(1)
            GlobalData.gDalraToIDFile = GlobalData.gDataPath & GlobalData.Slash & "dalraTo.id"
            ' Setup for Heartbeat
            Dim ThisProcess As System.Diagnostics.Process
            Dim sProcess As String
            ThisProcess = System.Diagnostics.Process.GetCurrentProcess()
            GlobalData.gMyProcessID = ThisProcess.Id
            sProcess = ThisProcess.ProcessName
            ThisProcess = Nothing
            ' Heartbeat text is the process id and process name joined by a comma, for example
            ' 1234,procname for process 1234.
            GlobalData.gHeartBeat = GlobalData.gMyProcessID.ToString & "," & sProcess
            If RTData.rtbParentIsStandAlone Then
                ' Standalone runs check the stored registration: a non-empty key sets the licence
                ' level and marks the licence verified, an empty key leaves it unverified, which
                ' makes InitIO open the Registration page when not running as a service.
                Dim sKey As String = Registration.CheckRegistration()

                If sKey <> "" Then
                    ' Key is valid. Set license level and start the plug-in
                    Registration.SetLicenseLevel(sKey)
160:
                    RTData.rtbHSLicenseVerified = True
                End If

                ' The splash appears only for standalone runs that are not a service; InitIO hides
                ' it under the same condition and then drops the reference.
                If Not RTData.rtbService Then
                    ' Use status key in registry, then check registration
170:
                    GlobalData.gSplashShowing = True
180:
                    RTData.oSplash = New splash
190:
                    With RTData.oSplash
200:
                        ' The progress bar starts at a tenth of the splash width.
                        .aProgress.Width = .Width * 0.1
210:
                        .Show()
220:
                    End With
230:
                    ' Lets the splash paint before the long startup below keeps the same thread
                    ' busy.
                    Application.DoEvents()
                Else
                    GlobalData.gSplashShowing = False
                End If
240:
            Else
250:
                GlobalData.gSplashShowing = False
260:
            End If
261:

            ' The display version is computed here and again in RegisterCallback2 once the setup
            ' version has been read from the ini file.
            GlobalData.gDisplayVersion = MasterASP.DisplayVersion()
510:
            ' The Config path is prepared under both roots; after gDataPath was copied from
            ' gHomeseerPath they are the same folder.
            xapGlobal.CreateFolders(GlobalData.gHomeseerPath & GlobalData.Slash & "Config" & GlobalData.Slash & "dalraTo.ini")
511:
            xapGlobal.CreateFolders(GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "dalraTo.ini")

520:
            xapGlobal.CreateFolders(GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "Alternate" & GlobalData.Slash & "x")
530:
            xapGlobal.CreateFolders(GlobalData.gDataPath & GlobalData.Slash & "Data" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "x")

            Dim sPictureDirectory As String = GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Pictures"
540:
            xapGlobal.CreateFolders(sPictureDirectory & GlobalData.Slash & "x")
            Dim dir As DirectoryInfo = New DirectoryInfo(sPictureDirectory)
            'Place all files in the current directory into an array.
            Dim files() As FileInfo = dir.GetFiles("*.*")
            Dim TheFile As FileInfo
            ' Only files directly in the Pictures folder are renamed, with each space becoming an
            ' underscore, so "Front Yard.jpg" becomes "Front_Yard.jpg". A file whose new name
            ' already exists is left as it is.
            For Each TheFile In files
                ' If file has a space rename to file with underline
                If InStr(TheFile.Name, " ") > 0 AndAlso Not File.Exists(sPictureDirectory & GlobalData.Slash & Replace(TheFile.Name, " ", "_")) Then
                    TheFile.MoveTo(sPictureDirectory & GlobalData.Slash & Replace(TheFile.Name, " ", "_"))
                End If
            Next TheFile

            xapGlobal.CreateFolders(GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Data" & GlobalData.Slash & "x")
            xapGlobal.CreateFolders(GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "Cache" & GlobalData.Slash & "x")
            xapGlobal.CreateFolders(GlobalData.gDataPath & GlobalData.Slash & "Backup" & GlobalData.Slash & "x")

551:
            Calendar_ASP.LinuxTemplate()
571:

            ' Database and xAP readiness flags are reset before xAP starts; the database itself is
            ' set up later in RegisterCallback2.
            GlobalData.bDatabaseReady = False

560:
            ' Set the boolean variable that xAP has finished loading
            GlobalData.gXAPLoaded = False
61:
            GlobalData.gXAPReady = False
71:
            GlobalData.gXapAttempted = False
            ' Startup trace markers rise step by step, so the trace file shows the last step
            ' reached before a stall or failure.
            Common.TraceMessage("Startup 200", False, False)
574:
            ' From here on the db must be available

610:
            Common.TraceMessage("Startup 240", False, False)
620:
            ProcessLauncher.StartupLaunch()
630:
            Common.TraceMessage("Startup 260", False, False)
640:
            XapAppModule.InitXap()
650:
            Common.TraceMessage("Startup 280", False, False)
            ' The host IP is looked up once here and written to the trace with the next marker.
            GlobalData.gHostIP = Common.GetIP()
            Common.TraceMessage("Startup 285 " & GlobalData.gHostIP, False, False)
            ' If xAP did not finish loading by now ( threads and timers not running so forced
            If Not (GlobalData.gXAPLoaded) Then
                ' When InitXap has not flagged xAP as loaded by this point, Sprinklers.xAPStartup
                ' is called directly.
                Sprinklers.xAPStartup()
700:
            End If
710:
            Common.TraceMessage("Startup 290", False, False)
720:
            ' The second stage reads the ini settings, sets up the database and name tables, and
            ' registers menus and pages with the host.
            RegisterCallback2()

            ' =======================================================================================
            ' Note that code here will also run after end of callback 2 function if we are upgrading 
            ' from a previous version. Therefore global data on devices will not be available as
            ' full initialization would not have been completed. 
            ' ======================================================================================
            RegisterCallback1 = Nothing
        Catch ex As Exception
740:
            ' Errors go to the host log when there is a host interface, otherwise to the trace
            ' file when one is open. Erl gives the last numeric label passed, which places the
            ' failure in the startup sequence. The function returns Nothing either way.
            If GlobalData.oHS Is Nothing Then
750:
                If Not GlobalData.tsoTrace Is Nothing Then
760:
                    Common.TraceMessage("Startup " & Erl() & " " & ex.Message, True, False)
770:
                End If
780:
            Else
790:
                GlobalData.oHS.WriteLog("dalraTo", "RegisterCallback Line " & Erl() & " " & ex.Message)
800:
            End If
            RegisterCallback1 = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Second startup stage, called at the end of RegisterCallback1: reads dalraTo.ini, prepares
    ''' the database, fills the shared name tables, moves area names, starts the web server and
    ''' debug log, registers menus and pages with the host and writes a version entry to the log.
    ''' </summary>
    Public Sub RegisterCallback2()
        Dim tIniFile As IniTool
        Dim sUseSQL As String
        Dim sArea As String

        Try
20:
            tIniFile = New IniTool
30:
            ' Config\dalraTo.ini under the data root; most values read from it have double quotes
            ' removed before use.
            tIniFile.Load(GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "dalraTo.ini")
            ' NonX10Alias is true only when the quote-stripped value is numerically 1; a missing
            ' key reads as 0.
            RTData.rtbNonX10Alias = Val(Replace(tIniFile.Read("Homeseer Devices", "NonX10Alias", "0"), Chr(34), "")) = 1
40:
            sUseSQL = tIniFile.Read("Homeseer Devices", "UseSQL", "")
            Database.SetDatabaseType(sUseSQL)
50:
            GlobalData.SQLSource = Replace(tIniFile.Read("Homeseer Devices", "SQLSource", ""), Chr(34), "")
71:
            GlobalData.SQLUsername = Replace(tIniFile.Read("Homeseer Devices", "SQLUserName", ""), Chr(34), "")
72:
            GlobalData.SQLPassword = Replace(tIniFile.Read("Homeseer Devices", "SQLPassword", ""), Chr(34), "")
            ' The connection string is built after the database type and the three SQL settings
            ' have been stored.
            Database.SetConnectionString()
            ' Without a Database setting, the file defaults to
            ' Data\dalraTo\dalraTo.mdb under gDataPath. Quotes are stripped
            ' before the path goes through GetDatabasePath.
            GlobalData.gTemperatureDatabase = (ASPInit.GetDatabasePath(Replace(tIniFile.Read("Homeseer Devices", "Database", GlobalData.gDataPath & GlobalData.Slash & "Data" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "dalraTo.mdb"), Chr(34), "")))
170:
            ' read ini section to get setup version
            RTData.rtiVersion = Val(tIniFile.Read("Homeseer Devices", "Version", GlobalData.gLicensedVersion))
            ' The version defaults to the licensed version when the ini has none, and the display
            ' version is recomputed from it.
            GlobalData.gDisplayVersion = MasterASP.DisplayVersion()

            Common.TraceMessage("Startup 300", False, False)
180:
            ' SetupVersion runs after the version is known and before the ini file is closed.
            Sprinklers.SetupVersion()
            Common.TraceMessage("Startup 310", False, False)

            tIniFile.Close()
190:
            tIniFile = Nothing

            ' Backup the db if 3 or more days have elapsed since last backup
210:
            ' The backup runs before CreateDatabaseEnvironment, so it copies the database as it
            ' stood at startup.
            Database.BackupDB(True)
            Common.TraceMessage("Startup 320", False, False)

200:
            Database.CreateDatabaseEnvironment()

220:
            Common.TraceMessage("Startup 340", False, False)
            ' Get xAP Names for General Status
230:
            ' gUserSensorName, rtsStatusDevices and rtsStatusType are parallel lists of 99
            ' entries, indexed from 0: one index names a single status device in short form, full
            ' form and device type. For example, index 8 gives Inhibit External, Inhibit External
            ' Discrete and Relay. An entry added or removed has to be matched in all three lists.
            GlobalData.gUserSensorName = Split("Force Max," & _
                                            "Inhibit Day," & _
                                            "Inhibit Hours," & _
                                            "Inhibit Forecast," & _
                                            "Inhibit Rained," & _
                                            "Inhibit Raining," & _
                                            "Inhibit Wind," & _
                                            "Inhibit Odd-Even," & _
                                            "Inhibit External," & _
                                            "Inhibit MinDays," & _
                                            "Inhibit Time1," & _
                                            "Inhibit Time2," & _
                                            "Inhibit Time3," & _
                                            "Inhibit Time4," & _
                                            "Inhibit Time5," & _
                                            "Inhibit Time6," & _
                                            "Inhibit Time7," & _
                                            "Inhibit Time8," & _
                                            "Inhibit Setup," & _
                                            "Inhibit Season," & _
                                            "Inhibit Temp," & _
                                            "Inhibit Tod-Tom," & _
                                            "Inhibit Browser," & _
                                            "Inhibit ET," & _
                                            "Inhibit Cycles," & _
                                            "Inhibit User," & _
                                            "Inhibit Water Use," & _
                                            "Rain 5 Days," & _
                                            "Rain 4 Days," & _
                                            "Rain 3 Days," & _
                                            "Rain 2 Days," & _
                                            "Rain 1 Day," & _
                                            "Discrete 1," & _
                                            "Discrete 2," & _
                                            "Discrete 3," & _
                                            "Discrete 4," & _
                                            "Moisture 1," & _
                                            "Moisture 2," & _
                                            "Moisture 3," & _
                                            "Moisture 4," & _
                                            "Moisture 5," & _
                                            "Moisture 6," & _
                                            "Moisture 7," & _
                                            "Moisture 8," & _
                                            "Area 1," & _
                                            "Area 2," & _
                                            "Area 3," & _
                                            "Area 4," & _
                                            "Area 5," & _
                                            "Area 6," & _
                                            "Area 7," & _
                                            "Area 8 Status," & _
                                            "Site Status," & _
                                            "Meter 1," & _
                                            "Meter 2," & _
                                            "Meter 3," & _
                                            "Meter 4," & _
                                            "Meter 5," & _
                                            "Meter 6," & _
                                            "Meter 7," & _
                                            "Meter 8," & _
                                            "Avg Wind," & _
                                            "Max Light," & _
                                            "30 Day Rain," & _
                                            "Zone Ended," & _
                                            "Zone Starting," & _
                                            "Wind," & _
                                            "Rain," & _
                                            "Temperature," & _
                                            "Solar," & _
                                            "Humidity," & _
                                            "Current," & _
                                            "Forecast," & _
                                            "Fore Max," & _
                                            "Fore Min," & _
                                            "Fore Rain," & _
                                            "ET Sensor," & _
                                            "UV," & _
                                            "Radiation," & _
                                            "Solar Index," & _
                                            "Hist ET," & _
                                            "Daily ET," & _
                                            "Hourly ET," & _
                                            "Low Moisture," & _
                                            "Water Use," & _
                                            "Discrete," & _
                                            "Last Forecast," & _
                                            "Last Weather," & _
                                            "Self Mode," & _
                                            "Other Mode," & _
                                            "Mode," & _
                                            "Skip," & _
                                            "Manual Stop," & _
                                            "Version," & _
                                            "Override," & _
                                            "Discrete 5," & _
                                            "Discrete 6," & _
                                            "Discrete 7," & _
                                            "Discrete 8", _
                                           ",")

240:
            ' Full status device names, index for index with the short names above.
            RTData.rtsStatusDevices = Split("Force Max Days Without Water," & _
                                            "Inhibit Day of Week," & _
                                            "Inhibit Between Hours," & _
                                            "Inhibit Rain Forecast Future Days," & _
                                            "Inhibit Rain Actual Past Days," & _
                                            "Inhibit Rain Today," & _
                                            "Inhibit Average Wind," & _
                                            "Inhibit Odd-Even," & _
                                            "Inhibit External Discrete," & _
                                            "Inhibit Min Days Between Water," & _
                                            "Inhibit Area 1 Specific," & _
                                            "Inhibit Area 2 Specific," & _
                                            "Inhibit Area 3 Specific," & _
                                            "Inhibit Area 4 Specific," & _
                                            "Inhibit Area 5 Specific," & _
                                            "Inhibit Area 6 Specific," & _
                                            "Inhibit Area 7 Specific," & _
                                            "Inhibit Area 8 Specific," & _
                                            "Inhibit Setup Incomplete," & _
                                            "Inhibit Seasonal Shutdown," & _
                                            "Inhibit Low Temperature," & _
                                            "Inhibit Today-Tomorrow," & _
                                            "Inhibit Browser," & _
                                            "Inhibit Low ET," & _
                                            "Inhibit Max Cycles," & _
                                            "Inhibit By User," & _
                                            "Inhibit Water Consumption," & _
                                            "Actual Rain Prior 5 Day," & _
                                            "Actual Rain Prior 4 Day," & _
                                            "Actual Rain Prior 3 Day," & _
                                            "Actual Rain Prior 2 Day," & _
                                            "Actual Rain Prior 1 Day," & _
                                            "Input Discrete Area 1," & _
                                            "Input Discrete Area 2," & _
                                            "Input Discrete Area 3," & _
                                            "Input Discrete Area 4," & _
                                            "Soil Moisture Sensor Area 1," & _
                                            "Soil Moisture Sensor Area 2," & _
                                            "Soil Moisture Sensor Area 3," & _
                                            "Soil Moisture Sensor Area 4," & _
                                            "Soil Moisture Sensor Area 5," & _
                                            "Soil Moisture Sensor Area 6," & _
                                            "Soil Moisture Sensor Area 7," & _
                                            "Soil Moisture Sensor Area 8," & _
                                            "Area 1 Status," & _
                                            "Area 2 Status," & _
                                            "Area 3 Status," & _
                                            "Area 4 Status," & _
                                            "Area 5 Status," & _
                                            "Area 6 Status," & _
                                            "Area 7 Status," & _
                                            "Area 8 Status," & _
                                            "Site Status," & _
                                            "Water Meter 1," & _
                                            "Water Meter 2," & _
                                            "Water Meter 3," & _
                                            "Water Meter 4," & _
                                            "Water Meter 5," & _
                                            "Water Meter 6," & _
                                            "Water Meter 7," & _
                                            "Water Meter 8," & _
                                            "Average Wind," & _
                                            "Water Tank Level," & _
                                            "One Day Rain in 30 Days," & _
                                            "Zone Ended," & _
                                            "Zone Starting," & _
                                            "Wind Sensor," & _
                                            "Rain Sensor," & _
                                            "Temp Sensor," & _
                                            "Solar Sensor," & _
                                            "Humidity Sensor," & _
                                            "Current Icon," & _
                                            "Forecast Icon," & _
                                            "Forecast Max," & _
                                            "Forecast Min," & _
                                            "Forecast Rain Percentage," & _
                                            "ET Sensor," & _
                                            "UV Sensor," & _
                                            "Solar Radiation Sensor," & _
                                            "Last Hour Solar Index," & _
                                            "Historical Daily ET," & _
                                            "Daily ET," & _
                                            "Hourly ET x 100," & _
                                            "Lowest Soil Moisture," & _
                                            "Calculated Water Use," & _
                                            "Discrete Input," & _
                                            "Last Forecast Received," & _
                                            "Last Weather Received," & _
                                            "Self Redundancy Mode," & _
                                            "Other Redundancy Mode," & _
                                            "Auto-Manual Mode," & _
                                            "Skip Tomorrow," & _
                                            "Manual Stop," & _
                                            "Available Version," & _
                                            "Override," & _
                                            "Input Discrete Area 5," & _
                                            "Input Discrete Area 6," & _
                                            "Input Discrete Area 7," & _
                                            "Input Discrete Area 8", _
                                            ",")

250:
            ' Device type for each status entry, aligned index for index with the two name lists.
            RTData.rtsStatusType = Split("Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Relay," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "RainToday," & _
                                         "RainToday," & _
                                         "RainToday," & _
                                         "RainToday," & _
                                         "RainToday," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Moisture," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WaterFlow," & _
                                         "WindSpeed," & _
                                         "Index," & _
                                         "RainToday," & _
                                         "Text," & _
                                         "Text," & _
                                         "WindSpeed," & _
                                         "RainToday," & _
                                         "Temperature," & _
                                         "Temperature," & _
                                         "Humidity," & _
                                         "Index," & _
                                         "Index," & _
                                         "Temperature," & _
                                         "Temperature," & _
                                         "Index," & _
                                         "Moisture," & _
                                         "Index," & _
                                         "Index," & _
                                         "Index," & _
                                         "Index," & _
                                         "Index," & _
                                         "Index," & _
                                         "Moisture," & _
                                         "WaterFlow," & _
                                         "Switch," & _
                                         "Text," & _
                                         "Text," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Relay," & _
                                         "Text," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch," & _
                                         "Switch", _
                                         ",")

260:
            ' Twelve control alias names, zero-based in the order given.
            RTData.rtsControlAlias = Split("Skip Cycle," & _
                                            "Reset Watered Today," & _
                                            "Inhibit Tomorrow," & _
                                            "Allow Tomorrow," & _
                                            "Inhibit Today," & _
                                            "Allow Today," & _
                                            "Start All Manual," & _
                                            "Pause," & _
                                            "Restart," & _
                                            "Resume," & _
                                            "Stop All," & _
                                            "Disable Remote Alias", _
                                           ",")

270:
            '1 forced
            ' 2 DOW
            ' 3 HoD
            ' 4 Fcst
            ' 5 pRain
            ' 6 Rain Today
            ' 7 Wind
            ' 8 Even-Odd
            ' 9 External
            ' 10 MinDays
            ' 11-18 Start Time
            ' 19 Interview Incomplete
            ' 20 Season
            ' 21 Temp
            ' 22 TodayIsTomorrow
            ' 23 Browser In Control
            ' 24 ET
            ' 25 Max Cycles
            ' 26 User Paused
            ' 27 Water Use
            GlobalData.gInhibitReasonText = Split(",Forced,Day of Week,Between Hours," _
                & "Rain Forecast,Rain Past,Rain Today,Wind,Even-Odd,External,Min Days," _
                & "Start Time,Start Time,Start Time,Start Time,Start Time,Start Time," _
                & "Start Time,Start Time,Interview,Seasonal,Temperature,Tomorrow," _
                & "Browser,ET,Max Cycles,User Paused,Water Use", ",")

280:
            ' Eleven weather source names, zero-based in the order given.
            GlobalData.arrWeatherSource = Split("AWS/WU,NWS/Weather.com,xAP Weather.Report,xAP xAPBSC,Homeseer,Weatherhawk,CSV File,Computed from UV,Computed from Radiation,None,EPA", ",")
290:
            ' Note that the weather sensors must appear in the order they will update in Homeseer.
            GlobalData.arrWeatherSensorKey = Split("TempDC,HumidityDC,ETDC,WindDC,RainDC,SolarDC,UVDC,RadiationDC,CurrentIconDC,ForecastMaxDC,ForecastMinDC,ForecastRainDC,ForecastIconDC,Moisture1DC,Moisture2DC,Moisture3DC,Moisture4DC,Moisture5DC,Moisture6DC,Moisture7DC,Moisture8DC,External1DC,External2DC,External3DC,External4DC,External5DC,External6DC,External7DC,External8DC", ",")
300:
            ' Note that the weather sensors must appear in the order they will update in Homeseer.
            GlobalData.arrWeatherSensorName = Split("Temperature,Humidity,ET,Wind,Rain,Solar,UV,Solar Radiation,Current Icon,Forecast Max,Forecast Min,Forecast Rain,Forecast Icon,Moisture 1,Moisture 2,Moisture 3,Moisture 4,Moisture 5,Moisture 6,Moisture 7,Moisture 8,External Inhibit 1,External Inhibit 2,External Inhibit 3,External Inhibit 4,External Inhibit 5,External Inhibit 6,External Inhibit 7,External Inhibit 8", ",")
310:
            ' Type codes for the 29 weather sensors, in the same order as the 29 keys and 29 names
            ' above; a typed array is built and then stored.
            Dim arrWeatherSensorType() As Int16 = New Int16() {69, 71, 77, 67, 68, 70, 78, 79, 72, 74, 75, 76, 73, 37, 38, 39, 40, 41, 42, 43, 44, 33, 34, 35, 36, 96, 97, 98, 99}
            GlobalData.arrWeatherSensorType = arrWeatherSensorType
320:
            ' Split of this text gives 13 entries, with empty strings where no column is given.
            GlobalData.arrCSVColumn = Split("14,12,26,8,17,,27,28,,,,,", ",")
330:
            GlobalData.arrInputSource = Split("None,xAP,HS,UPB,Rain8Net,Growth,CSV", ",")
331:
            ' Entries after 24 hrs keep their leading space, for example " 7 days", because Split
            ' does not trim.
            GlobalData.arrWaterUseInterval = Split("None,Today,This Week,This Month,24 hrs, 7 days, 30 days", ",")
340:
            GlobalData.arrInputSourceLabel = Split("ID,Address,Device Code,Device ID (DID),Module Number,Growth,Column", ",")

            ' Suffix appended after an icon name. In OverallStatus, SprinklerOff plus this suffix
            ' completes src='/dalraTo/Images/SprinklerOff.gif' with a 12 by 12 size.
            GlobalData.iconSize = ".gif' height='12' width='12'></a></td>"

            Common.TraceMessage("Startup 350", False, False)

360:
            ' Host access from here on goes through this wrapper object; ShutdownIO saves its
            ' devices and then releases it.
            GlobalData.hs = New branelorHomeseer
            Dim iLoop As Integer
            ' Moves the names of areas 0 to 7 from the ZONES section to AREA. The old entry is
            ' overwritten with two quote characters, which strip to empty, so later startups skip
            ' it and cannot blank the moved name.
            For iLoop = 0 To 7
600:
                ' Move Area Name to Area grouping
                sArea = GlobalData.hs.GetIniSetting("ZONES", "AreaName" & iLoop, "", "dalraTo.ini")
                If Replace(sArea, Chr(34), "") <> "" Then
                    GlobalData.hs.SaveIniSetting("AREA", "AreaName" & iLoop, sArea, "dalraTo.ini")
                    GlobalData.hs.SaveIniSetting("ZONES", "AreaName" & iLoop, Chr(34) & Chr(34), "dalraTo.ini")
                End If
            Next

            Common.TraceMessage("Startup 360", False, False)
            ' Login names are matched without regard to case under the current culture.
            TCPServerModule.LoginDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            ' Set up http server
365:
            ASPInit.HTTPServerSetup()
            Common.TraceMessage("Startup 370", False, False)

370:

            ' LogicDebug must read exactly 1 to enable the debug log, which is opened next.
            RTData.rtbDebugLog = GlobalData.hs.GetIniSetting("Homeseer Devices", "LogicDebug", "0", "dalraTo.ini") = "1"
380:
            Sprinklers.OpenDebugLogFile()
            Common.TraceMessage("Startup 380 Debug=" & RTData.rtbDebugLog, False, False)
            ' Register menu with Homeseer
            '
390:
            ' Menus are registered only for host runs, once per registration, and only when
            ' ShowInMenu is 1 after quotes are removed; a missing setting defaults to 1.
            If Not RTData.rtbParentIsStandAlone And Not bRegisteredWithHS Then
400:
                If Replace(GlobalData.hs.GetIniSetting("Sprinklers", "ShowInMenu", "1", "dalraTo.ini"), Chr(34), "") = "1" Then
410:
                    bRegisteredWithHS = True
                    If Not GlobalData.HS3 Then
420:
                        ' Older hosts take the parent name and a menu label; each label registered
                        ' here has a matching case in SelectMenu, which opens the page.
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Interview")
430:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Devices")
440:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Wiring")
450:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Layout")
451:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Zones")
460:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Areas")
470:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Site")
480:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Remote")
490:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Sensors")
501:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Other")
500:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Picture Entry")
510:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Zone Status")
520:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "General Status")
530:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Run List")
540:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Run Log")
550:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Programs")
560:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Touch Zone")
570:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Touch Area")
580:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Serial IO")
590:
                        GlobalData.callback.RegisterMenu(GlobalData.gParent, "Help")
                    Else
                        ' Note that version number must be explicitly passed in. No global value to get it. 
                        GlobalData.callback.RegisterMenu("interview", "Interview", GlobalData.gDisplayVersion)
                        ' Newer hosts take a link name, a label and the display version; each link
                        ' name is a Page value ControlSystemsAsp recognises, for example rain8
                        ' leads to Rain8ASP.Rain8Page.
                        GlobalData.callback.RegisterMenu("rain8", "Devices Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("wiring", "Wiring Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("layout", "Layout Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("zone", "Zones Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("area", "Areas Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("site", "Site Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("remote", "Remote Control Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("sensor", "Weather Sensor Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("other", "Other Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("program", "Programs Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("xap", "Xap Setup", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("pictureentry", "Picture Entry", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("sprinkler", "Zone Status", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("generalstatus", "General Status", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("runlist", "Run List", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("log", "Run Log", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("iowindow", "Serial IO", GlobalData.gDisplayVersion)
                        GlobalData.callback.RegisterMenu("help", "Help", GlobalData.gDisplayVersion)
                    End If
                    ' Pages that ControlSystemsAsp reaches by prefix, such as Calendar and
                    ' Pictures, are registered here under their bare names; InitIO adds one
                    ' Calendar page per visible device.
                    If GlobalData.HS3 Then
                        ' Pages for Devices
                        GlobalData.callback.RegisterPage("Detail", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Calendar", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Pictures", "dalraTo", "")
                        ' Site Pages
                        GlobalData.callback.RegisterPage("ZoneTime", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Handheld", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Touch", "dalraTo", "")
                        GlobalData.callback.RegisterPage("TouchArea", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Kiosk", "dalraTo", "")
                        GlobalData.callback.RegisterPage("KioskArea", "dalraTo", "")
                        GlobalData.callback.RegisterPage("weather", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Poll", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Annual", "dalraTo", "")
                        GlobalData.callback.RegisterPage("Error", "dalraTo", "")
                        GlobalData.callback.RegisterPage("schedule", "dalraTo", "")
                        GlobalData.callback.RegisterPage("zonetime", "dalraTo", "")
                    End If
601:
                End If
610:
            End If
            Common.TraceMessage("Startup 390", False, False)

620:
            ' The xAP startup message is logged only in xAP mode, when a message exists and when
            ' the debug log is on.
            If GlobalData.gXapMode Then
                ' Send a debug log if enabled to show in log that xAP was successfully loaded.
630:
                ' If xAP has been loaded, broadcast the sprinklers heartbeat
                If GlobalData.gXAPStartupMessage <> "" Then
                    If RTData.rtbDebugLog Then
                        Common.hsWritelog("dalraTo Debug", GlobalData.gXAPStartupMessage)
                    End If
650:
                End If
660:
            End If

670:
            ' Standalone runs log the assembly version, display version and path; host runs log
            ' registration, or show a message box when no host interface was obtained.
            If RTData.rtbParentIsStandAlone Then
680:
                Common.hsWritelogNoBlink("dalraTo", "Version " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & " | " & Common.StripHTML(GlobalData.gDisplayVersion) & " Running at " & GlobalData.gHomeseerPath)
690:
            Else

                If Not GlobalData.oHS Is Nothing Then
700:
                    Common.hsWritelog("dalraTo", "Version " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & " | " & Common.StripHTML(GlobalData.gDisplayVersion) & " Registered with Homeseer")
710:
                Else
720:
                    MsgBox("Unable to access HS interface")
730:
                End If
            End If
        Catch ex As Exception
750:
            ' Same error reporting as RegisterCallback1, tagged with this method's name.
            If GlobalData.oHS Is Nothing Then
760:
                If Not GlobalData.tsoTrace Is Nothing Then
770:
                    Common.TraceMessage("Startup " & Erl() & " " & ex.Message, True, False)
780:
                End If
790:
            Else
800:
                GlobalData.oHS.WriteLog("dalraTo", "RegisterCallback2 Line " & Erl() & " " & ex.Message)
810:
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Reports OK with no hardware state consulted.
    ''' </summary>
    Public Function InterfaceStatus() As Int16

        InterfaceStatus = HOMESEER_STATUS.OK

    End Function
    ''' <summary>
    ''' X10 entry points: InitX10 only records that the host enabled X10 and returns an empty
    ''' string; the configuration, shutdown and command methods have empty bodies.
    ''' </summary>
    Public Sub ConfigX10()
    End Sub
    Public Sub ShutDownX10()
        'Not Used
    End Sub
    Public Function InitX10(ByVal Port As Integer) As String

        GlobalData.gX10Enabled = True
        InitX10 = ""

    End Function
    Public Sub Exec(ByVal dv As Object, ByVal housecode As String, ByVal DeviceCode As String, ByVal Command_Renamed As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short)
        ' Not used
    End Sub
    Public Sub ExecWait(ByVal dv As Object, ByVal housecode As String, ByVal DeviceCode As String, ByVal Command_Renamed As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short)
        'Not Used
    End Sub
    ''' <summary>
    ''' Third startup stage, called by the host after registration: creates the event handler and
    ''' TCP client, sets up hardware, closes the splash, checks the licence, renames the forecast
    ''' rain device and registers per-device calendar pages. Returns the hardware setup string, or
    ''' an error text when anything throws.
    ''' </summary>
    Public Function InitIO(ByVal Port As Integer) As String

        ' ====================================================================================
        Dim sReturn As String
        Dim i As Integer
        Dim oDevice As Object

        Try
20:
30:
40:
            sReturn = "" ' Successful Homeseer starting string
50:
60:
            ' The popup counter starts from zero for this run.
            GlobalData.gPopupIndex = 0

            '  Spawn separate tasks to handle Homeseer event handling and Prinelin Termination commands
            '  - Prinelin Event Handler is used to drive heartbeats and other timed events, as well 
            '    as accepting commands from external programs.
            '  - Prinelin Termination monitors the Homeseer device status and executes the saved program code
            '    that corresponds to sprinkler events such as On, Off, Resume, Pause, etc.

130:
            ' HSEvent forwards to this object, so host events are handled only from this point.
            RTData.oCommAndTimer = New HomeseerApp
140:
            Common.StartupProgress(10, "HTTP")
150:
            RTData.oTCPClient = New TCPClient()
70:
            ' The string from hardware setup becomes InitIO's result when nothing below throws.
            sReturn = Common.InitHW(Port)
80:
            ' There is a problem where MM Camera manager goes into a look with this statement
            ' mobi problem. It returns a different type. 
            If IsNumeric(GlobalData.hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini")) Then
81:
                Common.TraceMessage("initIO 80 " & TypeName(GlobalData.hs), False, False)
82:
                ' A numeric zip code triggers ZipCode_Change only while the Evap setting is empty;
                ' when Evap is already set the call is skipped.
                If GlobalData.hs.GetIniSetting("Homeseer Devices", "Evap", "", "dalraTo.ini") = "" Then
90:
                    ASPInit.ZipCode_Change(GlobalData.hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini"))
100:
                End If
            End If
110:
            ' IO is marked enabled only after hardware setup and zip code handling complete
            ' without throwing.
            GlobalData.gIOEnabled = True
120:
            Common.StartupProgress(90, "Timers Init")

            ' The splash is hidden under the same condition it was shown in RegisterCallback1; the
            ' reference is dropped below in every case.
            If RTData.rtbParentIsStandAlone And Not RTData.rtbService Then
211:
                RTData.oSplash.Hide()
231:
                Application.DoEvents()
            End If
160:

            RTData.oSplash = Nothing

170:
            GlobalData.gSplashShowing = False

171:
172:
            If RTData.rtbParentIsStandAlone And Not RTData.rtbService Then
173:

                ' Licence check for standalone, non-service runs: an unverified licence opens
                ' Registration. For Enterprise licences the decrypted key, less its first two
                ' characters, must parse as a date; a key of none, an unparsable date or a date
                ' more than 15 days past also opens Registration.
                If Not RTData.rtbHSLicenseVerified Then
174:
                    SelectMenu("Registration")
                Else
175:
                    If GlobalData.gLicensedVersion = ProgramType.Enterprise Then
                        If GlobalData.sLicenseKey <> "none" Then

651:
                            Dim sDate As String = Common.DeCryptVBS(GlobalData.sLicenseKey, "License").Substring(2)
                            If IsDate(sDate) Then
681:
                                ' DateDiff counts days from now to the key date. A date 20 days
                                ' ago gives 15 - 20 = -5 and opens Registration; a date 10 days
                                ' ago gives 5 and does not.
                                If (15 + DateDiff(DateInterval.Day, Now, CDate(sDate))) < 0 Then SelectMenu("Registration")
                            Else
                                SelectMenu("Registration")
                            End If
                        Else
                            SelectMenu("Registration")
                        End If
                    End If
                End If

            End If
177:
            ' Self-monitoring runs spawn the restart helper here.
            If RTData.rtbSelfMonitoring Then
                Common.TraceMessage("initIO 177", False, False)
178:
                Common.SpawnRestart()
            End If
            Common.TraceMessage("initIO 179 " & TypeName(GlobalData.oHS) & " " & GlobalData.HS3.ToString, False, False)
            ' The device whose code is rtsHouseCode followed by 76 is renamed to match the weather
            ' source: source 2 gets Forecast Rain x 100, any other source Forecast Rain
            ' Percentage. A DeviceExists result of -1 or below skips the rename.
            i = GlobalData.hs.DeviceExists(RTData.rtsHouseCode & "76")
            If i > -1 Then
179:
                oDevice = GlobalData.hs.GetDevice(i)
                If Not oDevice Is Nothing Then
                    ' Newer hosts read and write the name through oHS.Device_Name; older ones use
                    ' the device object's Name property.
                    If GlobalData.HS3 Then
                        Common.TraceMessage("initIO 198 " & (RTData.rtsWeatherSource Is Nothing).ToString, False, False)
198:
                        If RTData.rtsWeatherSource = "2" Then ' xAP
192:
                            If GlobalData.oHS.Device_Name(oDevice) <> "Forecast Rain x 100" Then
                                ' Rename for consistency'
193:
                                GlobalData.oHS.Device_Name(oDevice) = "Forecast Rain x 100"
                            End If
194:
                        Else
                            If GlobalData.oHS.Device_Name(oDevice) <> "Forecast Rain Percentage" Then
                                ' Rename for consistency'
195:
                                GlobalData.oHS.Device_Name(oDevice) = "Forecast Rain Percentage"
                            End If
                        End If

                    Else
181:
                        If RTData.rtsWeatherSource = "2" Then
182:
                            If oDevice.Name <> "Forecast Rain x 100" Then ' Rename for consistency
183:
                                oDevice.Name = "Forecast Rain x 100"
                            End If
184:
                        Else
                            If oDevice.Name <> "Forecast Rain Percentage" Then
185:
                                oDevice.Name = "Forecast Rain Percentage"
                            End If
                        End If
                    End If
                End If
            End If
            oDevice = Nothing
            Common.TraceMessage("initIO 185 " & sReturn, False, False)
            ' Calendar pages are registered only on the first InitIO after RegisterCallback1
            ' cleared gInitComplete, and only for newer hosts. Each visible device gets a page
            ' named Calendar followed by its upper-cased key.
            If Not GlobalData.gInitComplete Then
                If GlobalData.HS3 Then
1200:
                    For Each oDevicePair As KeyValuePair(Of String, Device) In GlobalData.hs.Devices
1210:
                        Dim oDev As Device = oDevicePair.Value
1220:
                        Dim sKey As String = oDevicePair.Key.ToUpper
1250:
                        If Not oDev.Hide Then
                            GlobalData.callback.RegisterPage("Calendar" & sKey, "dalraTo", "")
                        End If
                        oDev = Nothing
                    Next
                End If
            End If

180:
            GlobalData.gInitComplete = True

            InitIO = sReturn

        Catch ex As Exception
            Common.TraceMessage("initIO 200 " & ex.Message, False, False)
200:
            ' Errors are traced and logged, and the host receives a text starting with dalraTo
            ' InitIO Error in place of the hardware string.
            Common.hsWritelogEx("dalraTo", "InitIO", ex.Message)
210:
            InitIO = "dalraTo InitIO Error " & ex.Message
        End Try
    End Function

    ' =====================================================================================
    ' ShutdownIO is called once for the Interface and again for each Device
    ' Developer call are harmless, but it would be better to only shutdown our own devices
    ' and leave the interface connected
    ' =====================================================================================
    Public Sub ShutdownIO()
        Dim iLoop As Short
        Dim iAreaLoop As Short

        Try
            ' Waits one second at a time while a water evaluation is running and stops waiting
            ' once the flag clears; when the flag is already clear the loop passes straight
            ' through.
            For iLoop = 0 To 9
                While RTData.rtbEvaluateWaterNowActive
                    System.Threading.Thread.Sleep(1000)
                    If Not RTData.rtbEvaluateWaterNowActive Then Exit For
                End While
            Next

20:

            ' Shutdown is flagged before any hardware is stopped.
            GlobalData.gShutdown = True
30:
            ProcessLauncher.StopRoleMonitor()
40:
            RTData.oCM11AClass.Shutdown_CM11A()
            RTData.oW800Class.ShutdownW800()
            RTData.oCrestronClass.ShutdownCrestron()
            Rain8Module.ShutdownRain8Net()
50:
            ' The last sprinkler record is written while the database connection is still open; it
            ' is closed further down.
            Database.UpdateSprinklerTableLastRecord()
60:
            ' The W800 host interface, when present, is shut down before its reference is dropped.
            If Not GlobalData.oW800hs Is Nothing Then
70:
                GlobalData.oW800hs.ShutdownIO()
80:
                GlobalData.oW800hs = Nothing
90:
            End If
100:
            RTData.oRain8X10Class.CloseRain8RFPort()
110:
            If GlobalData.gSpeechLoaded Then
120:
130:
            End If
140:
            ' Handler references are cleared after their shutdown calls above; HSEvent finds
            ' Nothing from here on.
            RTData.oCommAndTimer = Nothing
            RTData.oRealTimeClass = Nothing
            RTData.oRain8Class = Nothing
            RTData.oRain8X10Class = Nothing
            RTData.oRain8UPBClass = Nothing
            RTData.oCM11AClass = Nothing
            RTData.oW800Class = Nothing
            RTData.oCrestronClass = Nothing

160:
            RTData.oTCPClient = Nothing
            ' The HTTP server is stopped and disposed before its reference is dropped.
            If Not (RTData.oHTTPServer Is Nothing) Then
                RTData.oHTTPServer.Shutdown()
                RTData.oHTTPServer.Dispose()
                RTData.oHTTPServer = Nothing
            End If
            ' Deletes the file named by gvol_num when it exists.
            If System.IO.File.Exists(GlobalData.gvol_num) Then
310:
                System.IO.File.Delete(GlobalData.gvol_num)
180:
            End If

            ' State is saved and devices written before the host wrapper is released and the
            ' connection closed, since both steps need those objects.
            Database.SaveState()
190:

            GlobalData.hs.SaveDevices()

200:
            GlobalData.hs = Nothing
210:
            Database.CloseConnection()
220:
            RTData.rtoHomeseerDeviceDictionary = Nothing

230:
            GlobalData.Rain8UnitDictionary = Nothing
240:
            GlobalData.Rain8DeviceDictionary = Nothing
250:
            GlobalData.X102Dictionary = Nothing
260:
            GlobalData.PictureDictionary = Nothing
270:
            RTData.rtoZoneKeyDictionary = Nothing
280:
            RTData.rtoAliasDictionary = Nothing
290:
            RTData.rtoXapReportingDictionary = Nothing
300:
            GlobalData.WeatherSensorObjectCollection = Nothing
311:
            GlobalData.ReversertoAliasDictionary = Nothing
            RTData.HS3DeviceControlDictionary = Nothing
320:
            GlobalData.Rain8NetXapResponseDictionary = Nothing
330:
            RTData.rtoValveDictionary = Nothing
340:
            GlobalData.InternalSensorCollection = Nothing
            GlobalData.HSMeterCollection = Nothing
            GlobalData.HSSwitchCollection = Nothing
350:
            GlobalData.UPBMeterCollection = Nothing
360:
            GlobalData.UPBSwitchCollection = Nothing
370:
            GlobalData.NetMeterCollection = Nothing
380:
            GlobalData.NetSwitchCollection = Nothing
390:
            RTData.rtoPumpDictionary = Nothing
400:
            RTData.rtoFertDictionary = Nothing
410:
            ' Eight areas, 0 to 7, each with water, soil and discrete sensor slots to release.
            For iAreaLoop = 0 To 7
420:
                RTData.rtoAreaWaterSensor(iAreaLoop) = Nothing
430:
                RTData.rtoAreaSoilSensor(iAreaLoop) = Nothing
                RTData.rtoAreaDiscreteSensor(iAreaLoop) = Nothing
440:
            Next
450:
            RTData.rtoRainSensor = Nothing
460:
            RTData.rtoWindSensor = Nothing
470:
            RTData.rtoHumiditySensor = Nothing
480:
            RTData.rtoTemperatureSensor = Nothing
490:
            RTData.rtoSolarSensor = Nothing
500:
            RTData.rtoCurrentIconSensor = Nothing
510:
            RTData.rtoForecastIconSensor = Nothing
520:
            RTData.rtoForecastMaxSensor = Nothing
530:
            RTData.rtoForecastMinSensor = Nothing
540:
            RTData.rtoForecastRainSensor = Nothing
550:
            RTData.rtoUVSensor = Nothing
560:
            RTData.rtoRadiationSensor = Nothing
570:
            RTData.rtoETSensor = Nothing
            ' Closing the debug log has its own handler, so a failure there still lets the trace,
            ' echo and writelog files close.
            Try
                If Not GlobalData.Debugtso Is Nothing Then
                    GlobalData.Debugtso.Flush()
                    GlobalData.Debugtso.Close()
580:
                    GlobalData.Debugtso.Dispose()
                End If
            Catch ex As Exception

            End Try

            If Not GlobalData.tsoTrace Is Nothing Then
                GlobalData.tsoTrace.Close()
590:
                GlobalData.tsoTrace = Nothing
            End If
            If Not GlobalData.tsoEcho Is Nothing Then
                GlobalData.tsoEcho.Close()
                GlobalData.tsoEcho = Nothing
            End If
620:
            RTData.rtoStationDictionary = Nothing
630:
            GlobalData.gBSCCollection = Nothing
650:
            RTData.rtoX10Collection = Nothing
670:
            GlobalData.gCSVColumnDictionary = Nothing
680:
            ' The writelog file is flushed before closing so buffered entries reach the disk.
            If Not GlobalData.tsoWritelogFile Is Nothing Then
                GlobalData.tsoWritelogFile.Flush()
                GlobalData.tsoWritelogFile.Close()
                GlobalData.tsoWritelogFile = Nothing
            End If
690:
            ' The instance published in RegisterCallback1 is cleared last. An exception at any
            ' step in this method ends the remaining cleanup with nothing logged.
            GlobalData.oMe = Nothing
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Returns the level set in the constructor, 2 unless changed elsewhere.
    ''' </summary>
    Public Function AccessLevel() As Integer

        AccessLevel = GlobalData.gAccessLevel ' multi user

    End Function
    Public Function Capabilities() As Integer

        'CA_IO = bit mask of hs.dll level device control capabilities

        Capabilities = CA_IO

    End Function
    ''' <summary>
    ''' The same name serves as the log source throughout this class and as the default parent name.
    ''' </summary>
    Public Function name() As String

        name = "dalraTo"

    End Function
    Public Sub ConfigIO()

        ' An options request from the host opens the Other setup page, matching HasOptions.
        SelectMenu("Other")

    End Sub

    Public Sub SetIO(ByVal dv As Object, ByVal housecode As String, ByVal DeviceCode As String, ByVal Command_Renamed As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short)

        ' Debug mode logs each device command before it is forwarded to the xAP module.
        If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "SetIO House=" & housecode & ", Device=" & DeviceCode & ", Command=" & Command_Renamed & ", Brightness=" & brightness)

        ' Sends xAP messages if xAP enabled
        xAPModule.SprinklerSetIO(housecode, DeviceCode, Command_Renamed)
    End Sub
    '=================================================================================
    ' IR control code
    '=================================================================================
    Public Function IRPortType() As Integer

        ' IR answers are fixed: port type 1, match support True, no key matchable, key colour 0
        ' and every key learnable. InitIR only records that IR is enabled, and the zone, play,
        ' learn and button methods have empty bodies.
        IRPortType = 1
    End Function
    Public Function InitIR(ByVal Port As Integer) As String

        GlobalData.gIREnabled = True
        InitIR = ""

    End Function
    Public Function ShutDownIR()

        ShutDownIR = ""
    End Function

    ' Returns True or False to indicate support for the Plug-in matching methods
    Public Function IRMatchSupport() As Boolean
        IRMatchSupport = True
    End Function

    Public Function IsMatchable(ByVal loc_Renamed As Integer)
        ' This method is called to determine if a received code should be put in a special popup menu
        ' for matching. It accepts the location of the key for which menu will be popped up, and
        ' returns True or False to indicate if it should be popped up.
        IsMatchable = False
    End Function
    ' present a configuration box
    Public Sub ConfigIR()
        'User has pressed remotes button in Homeseer
    End Sub
    Public Function KeyColor(ByVal loc_Renamed As Integer) As Integer
        ' This function allows customization of keys on the closest match
        ' page by setting the background color for the specified key
        KeyColor = 0 ' invisible
    End Function
    Public Function KeyLearnable(ByVal loc_Renamed As Integer) As Boolean
        ' This function tells the remote package if the specified key can be used
        ' to learn a new code or not.
        KeyLearnable = True
    End Function
    ' =====================================================================================
    ' This sub is called whenever the remote control zone is changed
    ' =====================================================================================
    Public Sub SetZone(ByVal zone As Integer)
    End Sub
    ' =====================================================================================
    ' PlayIR is called when the Homeseer client wants to send out a specific key-code.
    ' =====================================================================================
    Public Sub PlayIR(ByVal loc_Renamed As Integer)
    End Sub

    Public Sub LearnIR(ByVal loc_Renamed As Integer)
    End Sub
    Public Sub ButtonPress(ByVal ButtonName)
    End Sub
    ''' <summary>
    ''' Trigger, action and condition hooks: the Supports methods answer False, and the rest return
    ''' empty strings or do nothing.
    ''' </summary>
    Public Function SupportsTriggerUI() As Boolean

        SupportsTriggerUI = False

    End Function
    Public Function SupportsActionUI() As Boolean

        SupportsActionUI = False

    End Function
    Public Function TriggerUI(ByVal trigger_String) As String

        TriggerUI = ""

    End Function
    Public Function TriggerUIFormat(ByVal trig As String) As String

        TriggerUIFormat = ""

    End Function
    Public Sub ModifyTriggerUI(ByVal controls_Renamed)

    End Sub
    Public Function CustomActionDialogUI(ByVal action_string) As String

        CustomActionDialogUI = ""

    End Function
    Public Function ValidateTriggerUI(ByVal trigstr As String)

        ValidateTriggerUI = ""

    End Function
    Public Function ValidateActionUI(ByVal trigstr As String)

        ValidateActionUI = ""

    End Function
    Public Function SupportsConditionUI() As Boolean

        SupportsConditionUI = False

    End Function
    Public Function ConditionUI(ByVal cond_num As Short) As String

        ConditionUI = ""

    End Function
    Public Function ConditionUIFormat(ByVal cond_str) As String

        ConditionUIFormat = ""

    End Function
    Public Function ConditionCheck(ByVal cond_str) As String

        ConditionCheck = ""

    End Function
    ''' <summary>
    ''' Returns no content; pages are produced by ControlSystemsAsp.
    ''' </summary>
    Public Function GenPage(ByVal lnk As String) As String

        GenPage = ""

    End Function
    Public Sub SelectMenu(ByVal strMenu As String)
        Select Case strMenu
            Case "Rain8", "Devices"
                If TCPServerModule.bTCPServer Then
                    ' ShellExecute turns backslashes into forward slashes, so a URL built as
                    ' host:port\rain8 reaches the browser as host:port/rain8.
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\rain8", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=rain8", Nothing, 1)
                End If
            Case "Wiring"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\wiring", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=wiring", Nothing, 1)
                End If
            Case "Picture Entry"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\pictureentry", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=pictureentry", Nothing, 1)
                End If
            Case "Layout"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\layout", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=layout", Nothing, 1)
                End If
            Case "Areas"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\area", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=area", Nothing, 1)
                End If
            Case "Zones"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\zone", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=zone", Nothing, 1)
                End If
            Case "Programs"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\program", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=program", Nothing, 1)
                End If
            Case "Site"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\site", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=site", Nothing, 1)
                End If
            Case "Remote"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\remote", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=remote", Nothing, 1)
                End If
            Case "Other"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\other", Nothing, 1)
                Else
                    ' The ASP path uses others and the TCP path other; ControlSystemsAsp accepts
                    ' both names.
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=others", Nothing, 1)
                End If
            Case "Picture Entry"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\pictureentry", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=pictureentry", Nothing, 1)
                End If
            Case "Sensor", "Sensors"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\sensor", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=sensor", Nothing, 1)
                End If
            Case "Zone Status"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\sprinkler", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=sprinkler", Nothing, 1)
                End If
            Case "General Status"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\status", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=status", Nothing, 1)
                End If
            Case "Run List"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\runlist", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=runlist", Nothing, 1)
                End If
            Case "Run Log"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\log", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=log", Nothing, 1)
                End If
            Case "Touch Zone"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\touch", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=touch", Nothing, 1)
                End If
            Case "Touch Area"
                ' Touch Zone Pressed
                If Not (RTData.rtiVersion = 0) Then
                    ' Setup version 0 falls back to the zone touch page instead of the area page.
                    If TCPServerModule.bTCPServer Then
                        Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\toucharea", Nothing, 1)
                    Else
                        Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=toucharea", Nothing, 1)
                    End If
                Else
                    If TCPServerModule.bTCPServer Then
                        Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\touch", Nothing, 1)
                    Else
                        Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=touch", Nothing, 1)
                    End If
                End If
            Case "Interview"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\interview", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=interview", Nothing, 1)
                End If
            Case "Registration"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\registration", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=registration", Nothing, 1)
                End If
            Case "Messages"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\messages", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=messages", Nothing, 1)
                End If
            Case "Serial IO"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\iowindow", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "\dalraTo\dalraTo.asp?Page=iowindow", Nothing, 1)
                End If
            Case "W800 Config"
                ' Delegates to the W800 interface's own configuration when one was loaded;
                ' otherwise nothing happens.
                If Not GlobalData.oW800hs Is Nothing Then
                    GlobalData.oW800hs.ConfigIO()
                End If

            Case "Help"
                If TCPServerModule.bTCPServer Then
                    Me.ShellExecute(0, Nothing, IE, "http://" & Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "Server", "localhost", "dalraTo.ini"), Chr(34), "") & ":" & TCPServerModule.gServerPort & "\help", Nothing, 1)
                Else
                    Me.ShellExecute(0, Nothing, IE, GlobalData.Server & "/dalraTo/dalraTo.asp?Page=help", Nothing, 1)
                End If
            Case "MessageRead"
                ' Records when messages were last read; no page is opened.
                RTData.rtsLastReadTime = Now()
        End Select

    End Sub

    Public Function ActionUI(ByVal trigger_String As String) As String
        ' Not Used But SUpplied to meet HS interface requirements
        ActionUI = ""
    End Function
    Public Sub ModifyActionUI(ByVal controls_Renamed)

    End Sub
    Public Function ActionUIFormat(ByVal Action As String) As String

        ActionUIFormat = ""

    End Function
    Public Sub TriggerAction(ByVal actionStr As String)

    End Sub
    Public Function PagePut(ByVal sData As String) As String
        ' Passes posted data to the host link object and returns its reply unchanged.
        Return RTData.oHSLink.PagePut(sData)
    End Function
    Private Sub ShellExecute(ByVal i As Integer, ByVal s As String, ByVal sBroswer As String, ByVal sCommand As String, ByVal s2 As String, ByVal iFocus As Integer)

        ' Only the browser name and command are used; the other parameters are ignored.
        LaunchBrowser(sBroswer, Replace(sCommand, "\", "/"))

    End Sub
    ' ==============================================================
    ' Launch a browser to run Homeseer
    ' ==============================================================
    Private Sub LaunchBrowser(ByVal sBrowser As String, ByVal sCommand As String)
        ' The URL goes to the browser the caller names (Iexplore), as the tray opens its pages.
        System.Diagnostics.Process.Start(sBrowser, sCommand)
    End Sub
    ''' <summary>
    ''' Builds a map from device key to display name for the devices the host reports. The key is
    ''' the upper-cased name with spaces turned into underscores, so Front Lawn becomes FRONT_LAWN;
    ''' a later device with the same key, such as front lawn, is skipped and the first name kept.
    ''' Devices with an empty name are left out.
    ''' </summary>
    Public Function ListOfHSDevices() As Dictionary(Of String, String)
        Dim bRestart As Boolean
        Dim dict As New Dictionary(Of String, String)

        Dim sName As String
        Dim sKey As String
        Dim iLoop As Integer
        Dim oDevice As Object
        Dim oEnum As Object
        If GlobalData.HS2 Then
            If GlobalData.HS2 Then
                ' Older API: an enumerator is walked to its end; when the device count changed
                ' during a pass, a new enumerator is taken and the walk repeats, with the
                ' dictionary kept so devices already added are not duplicated.
                oEnum = GlobalData.hs.GetDeviceEnumerator
                If IsReference(oEnum) Then
                    bRestart = True
                    While (bRestart)
                        bRestart = False
                        While Not oEnum.Finished
                            If oEnum.CountChanged Then
                                bRestart = True ' seems this went wrong, need to start again
                            End If
                            oDevice = oEnum.GetNext
                            If Not oDevice Is Nothing Then
                                sName = oDevice.Name
                                sKey = Replace(sName.ToUpper, " ", "_")
                                If sKey <> "" Then
                                    If Not dict.ContainsKey(sKey) Then
                                        dict.Add(sKey, sName)
                                    End If
                                End If
                            End If
                        End While
                        If bRestart Then oEnum = GlobalData.hs.GetDeviceEnumerator
                    End While
                End If
                oEnum = Nothing
            Else
            End If
        Else
            ' Other hosts are read by index from 1 to DeviceCount; newer hosts give the display
            ' name through oHS.Device_Name.
            For iLoop = 1 To GlobalData.hs.DeviceCount
                oDevice = GlobalData.hs.GetDevice(iLoop)
                If Not oDevice Is Nothing Then
                    sKey = Replace(CStr(oDevice.Name).ToUpper, " ", "_")
                    If sKey <> "" Then
                        If Not dict.ContainsKey(sKey) Then
                            If GlobalData.HS3 Then
                                dict.Add(sKey, GlobalData.oHS.Device_Name(oDevice))
                            Else
                                dict.Add(sKey, oDevice.name)
                            End If
                        End If
                    End If

                End If

            Next
        End If
        Return dict
    End Function

    ' ====================================================================================
    ' Put Asp Pages here
    ' ====================================================================================

    Public Function ControlSystemsAsp(ByVal RequestObject As Object, ByVal ResponseObject As Object) As String
        ' This sub handles all requests from users.
        ' The URL they entered into their browser has come parsed so that we
        ' have a valid RequestObject and ResultObject.

        Dim HTMLResult As String
        ' Routes a browser request by its Page value. Names starting with detail, config_,
        ' pictures, calendar or zonetime carry an argument in the rest of the name; other names,
        ' with spaces removed, pick a page in the Select below, and unknown names get the general
        ' status page. Exceptions are logged and give an empty page.
        Dim Comma As Integer
        Dim sPage, Header, pHTMLHeader As String

        Try
            ' We have it in order of likely frequency so as to improve processing efficiency

20:
30:
            ' Page is matched in lower case; on newer hosts an empty query value is retried from
            ' the posted form.
            sPage = LCase(Common.hsQueryString(RequestObject, "Page"))
            If sPage = "" And GlobalData.HS3 Then
                ' Homeseer 3 bug - entry lower case.
                sPage = LCase(RequestObject.form("Page"))
            End If
            ' Guest mode applies only to host runs where the authenticated user name contains
            ' GUEST in any case; a guest asking for the interview gets the status page instead.
            GlobalData.gGuest = Not RTData.rtbParentIsStandAlone And InStr(1, RequestObject.ServerVariables("AUTH_USER"), "GUEST", CompareMethod.Text) > 0
40:
            ' Anything from a comma on is dropped: in status,2 the comma is at position 7, and
            ' Substring(0, 6) leaves status.
            Comma = InStr(sPage, ",")
50:
            If Comma > 0 Then
60:
                sPage = sPage.Substring(0, Comma - 1)
70:
            End If
            ' Prefixes of 8, 7 and 6 characters are cut, each only when the name is long enough,
            ' so short names leave them empty.
            If sPage.Length > 7 Then
80:
                Header = sPage.Substring(0, 8)
            Else
                Header = ""
            End If
            pHTMLHeader = ""
            If sPage.Length > 6 Then
                pHTMLHeader = sPage.Substring(0, 7)
            End If
            Dim pHTMLHeaderShort As String = ""
            If sPage.Length > 5 Then
                pHTMLHeaderShort = sPage.Substring(0, 6)
            End If
90:
            ' Detail names hold a one-digit number, a key and an underscore-led suffix. For
            ' detail3abc_xyz the underscore is at position 11, the key is Substring(7, 3) = abc,
            ' the suffix is Substring(11) = xyz and the number is 3. Without an underscore the
            ' result is empty.
            If pHTMLHeaderShort = "detail" Then
                ' Setup Actual Day of Week
100:
                Comma = InStr(sPage, "_")
110:
                If Comma > 0 Then
120:
                    HTMLResult = DetailASP.DetailPage(RequestObject, sPage.Substring(7, Comma - 8), sPage.Substring(Comma), Val(sPage.Substring(6, 1)))
                Else
                    HTMLResult = ""
                End If
            ElseIf pHTMLHeader = "config_" Then
150:
                HTMLResult = Schedule_ASP.ScheduleConfigPage(RequestObject, sPage.Substring(7))
            ElseIf Header = "pictures" Then
170:
                ' These 8-character prefixes pass the rest of the name as the argument; a bare
                ' calendar or zonetime also matches, passes an empty string and so never reaches
                ' the Select.
                HTMLResult = PicturesASP.PicturesPage(RequestObject, sPage.Substring(8))
            ElseIf Header = "calendar" Then
190:
                HTMLResult = Calendar_ASP.CalendarPage(RequestObject, sPage.Substring(8))
            ElseIf Header = "zonetime" Then
210:
                HTMLResult = ZoneTimeASP.ZoneTimePage(RequestObject, sPage.Substring(8))

            Else
230:
                'Menu Page
                Select Case Replace(sPage, " ", "")
                    Case "status", "generalstatus"
240:
                        HTMLResult = StatusASP.StatusPage(RequestObject, False)
                    Case "handheld"
260:
                        HTMLResult = StatusASP.StatusPage(RequestObject, True)
                    Case "schedule"
280:
                        HTMLResult = Schedule_ASP.SchedulePage(RequestObject)
                    Case "touch", "touchzone"
300:
                        HTMLResult = TouchASP.TouchPage(RequestObject)
                    Case "toucharea"
320:
                        HTMLResult = TouchAreaASP.TouchAreaPage(RequestObject)
                    Case "kioskarea"
340:
                        HTMLResult = TouchAreaASP.KioskAreaPage(RequestObject)
                    Case "kiosk"
360:
                        HTMLResult = TouchASP.KioskPage(RequestObject)
                    Case "wiring"
380:
                        HTMLResult = WiringASP.WiringPage(RequestObject)
                    Case "weather"
400:
                        HTMLResult = WeatherASP.WeatherTestPage(RequestObject)
                    Case "interview", "configlink"
                        If GlobalData.gGuest Then
                            HTMLResult = StatusASP.StatusPage(RequestObject, False)
                        Else
420:
                            HTMLResult = InterviewASP.InterviewPage(RequestObject)
                        End If
                    Case "area", "areas"
440:
                        HTMLResult = AreaASP.AreaPage(RequestObject)
                    Case "zone", "zones"
460:
                        HTMLResult = ZoneASP.ZonePage(RequestObject)
                    Case "program", "programs"
480:
                        HTMLResult = ProgramASP.ProgramPage(RequestObject)
                    Case "site"
500:
                        HTMLResult = MasterASP.MasterPage(RequestObject)
                    Case "remote"
520:
                        HTMLResult = RemoteASP.RemotePage(RequestObject)
                    Case "sensor", "sensors"
540:
                        HTMLResult = WeatherSetupASP.WeatherSetupPage(RequestObject)
                    Case "others", "other"
560:
                        HTMLResult = OtherASP.OthersPage(RequestObject)
                    Case "pictureentry"
580:
                        HTMLResult = PictureEntryASP.PictureEntryPage(RequestObject)
                    Case "rain8", "devices"
581:
                        HTMLResult = Rain8ASP.Rain8Page(RequestObject)
                    Case "sprinkler", "sprinklers", "zonestatus"
600:
                        HTMLResult = SprinklerASP.SprinklerPage(RequestObject)

                    Case "xap"
640:
                        HTMLResult = xapASP.xAPPage(RequestObject)
                    Case "help"
620:
                        HTMLResult = HelpASP.HelpPage(RequestObject)

                    Case "layout"
641:
                        HTMLResult = LayoutASP.LayoutPage(RequestObject)
                    Case "poll"
660:
                        ' Poll ignores the request and reports on the polling address held in
                        ' GlobalData.
                        HTMLResult = Rain8ASP.PollUpdate(GlobalData.gPollingAddress)
                    Case "log", "runlog"
680:
                        HTMLResult = LogASP.LogPage(RequestObject)
                    Case "runlist"
700:
                        HTMLResult = RunList.RunListPage(RequestObject)
                    Case "communicationtest"
701:
                        HTMLResult = CommunicationTest.CommunicationTestPage(RequestObject)
                    Case "messages"
720:
                        HTMLResult = MessageASP.MessagePage(RequestObject)
                    Case "iowindow", "serialio"
721:
                        HTMLResult = EchoASP.EchoPage(RequestObject)

                    Case "error"
740:
                        HTMLResult = ErrorASP.ErrorPage(RequestObject)
                    Case "hs"
760:
                        ' The hs and config pages are handed to the link objects' redirect pages.
                        HTMLResult = RTData.oHSLink.RedirPage(RequestObject)
                    Case "config"
780:
                        HTMLResult = RTData.oConfigLink.RedirPage(RequestObject)

                    Case Else
800:
                        ' Unrecognised names, including an empty Page, show the general status
                        ' page.
                        HTMLResult = StatusASP.StatusPage(RequestObject, False)
                End Select
            End If
        Catch ex As Exception
840:
            Common.hsWritelogEx("dalraTo", "ControlSystemsAsp Error", ex.Message)

            HTMLResult = ""
        End Try
        ControlSystemsAsp = HTMLResult
    End Function
    Public Function AddLinks(ByVal oRequest) As String
        ' The link bar HTML comes from Headers.AddSprinklerLinks for the given request.
        Return Headers.AddSprinklerLinks(oRequest)
    End Function
    Public Sub ForceNewDay()
        ' Starts a new watering day: clears per-zone daily flags and counters, sets disabled zone
        ' devices back to off and saves them, resets each area's timing to its first start slot,
        ' then saves state. Setup versions 0 and 1 are left untouched.
        Dim iZone As Short
        Dim sDC As String
        Dim iArea As Short

        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then Exit Sub

        For iZone = 0 To RTData.rtiZoneUbound
            RTData.rtbZoneWateredToday(iZone) = False
            RTData.rtbZoneAutoWateredToday(iZone) = False
            sDC = RTData.rtsZoneDeviceCode(iZone)
            ' A disabled zone device is set off and written to the database so it is no longer
            ' disabled on the new day.
            If GlobalData.hs.DeviceStatus(sDC) = DeviceStatus.DISABLED Then
                GlobalData.hs.SetDeviceStatus(sDC, DeviceStatus.OFF_)
                Database.SaveDeviceToDB(sDC)
            End If
            RTData.rtbZoneCarryover(iZone) = False
            RTData.rtbZoneStartedToday(iZone) = False
            RTData.rtnZoneRunTime(iZone) = 0
            RTData.rtbZoneMinDaysRoundRobin(iZone) = False
            RTData.rtbZoneFlowNotified(iZone) = False
            iArea = RTData.rtiZoneArea(iZone)
            ' Zones in areas 0 to 7 take their area's round-robin count and restart the area's
            ' round-robin and inter-zone timers from now; zones without such an area get a count
            ' of 1.
            If iArea >= 0 And iArea < 8 Then
                RTData.rtiZoneRoundRobinCount(iZone) = RTData.rtiAreaRoundRobinCount(iArea)
                RTData.rtdAreaMasterRoundRobinTime(iArea) = Now
                RTData.rtiAreaInterZoneDelay(iArea) = 0
                RTData.rtdAreaMasterInterZoneTime(iArea) = Now
            Else
                RTData.rtiZoneRoundRobinCount(iZone) = 1
            End If
            RTData.rtiZoneSyringDone(iZone) = 0
            RTData.rtiZoneWaterUseToday(iZone) = 0
            RTData.rtiZoneWaterUseHour(iZone) = 0
            RTData.rtiZoneFertUseToday(iZone) = 0
        Next

        ' Reset timing
        For iArea = 0 To RTData.rtiAreaUbound
            ' Each area returns to slot 0: the next start is slot 0's start time and the duration
            ' is slot 0's duration times rtnDurationFactor, so 10 with a factor of 1.5 gives 15.
            ' The restart copies are set the same way, so a restart also begins at slot 0.
            RTData.rtiAreaNextStartTime(iArea) = RTData.rtiAreaStartTime(iArea, 0)
            RTData.rtiAreaTimeSlot(iArea) = 0
            RTData.rtnAreaNextStartDuration(iArea) = RTData.rtnAreaDurationTime(iArea, 0) * RTData.rtnDurationFactor
            RTData.rtiAreaNextStartTimeRestart(iArea) = RTData.rtiAreaNextStartTime(iArea)
            RTData.rtiAreaTimeSlotRestart(iArea) = 0
            RTData.rtbAreaCycleActive(iArea) = False

        Next
        ' State is saved once, after all zones and areas are reset.
        Database.SaveState()
    End Sub
    ''' <summary>
    ''' For area 0, returns the non-empty entry whose device changed most recently; ties keep the
    ''' lower index because the comparison is strict, and an array of empty entries gives an empty
    ''' string. For other areas, returns the entry at that index, or empty when out of range.
    ''' </summary>
    Private Function Latest(ByVal arrZone() As String, ByVal iArea As Int16) As String

        Dim iLoop As Integer
        Dim sLatest As String = ""
        ' Starts far in the past so the first device with a later change time is taken.
        Dim dLatest As DateTime = #1/1/1900#

        If iArea = 0 Then
            For iLoop = 0 To arrZone.Length - 1
                If arrZone(iLoop) <> "" Then
                    If GlobalData.hs.DeviceLastChange(arrZone(iLoop)) > dLatest Then
                        dLatest = GlobalData.hs.DeviceLastChange(arrZone(iLoop))
                        sLatest = arrZone(iLoop)
                    End If
                End If
            Next
        Else
            If iArea >= LBound(arrZone) And iArea <= arrZone.Length - 1 Then
                sLatest = arrZone(iArea)
            End If
        End If
        Return sLatest

    End Function
    ' =====================================================================================
    ' Called from ThreadManual to set a zone on for the time it should remain open. It
    ' is important that the water display be shut off before it occurs.
    ' It may fail is another program has already locked the queue and is writing a 
    ' message to run the zone. 
    ' =====================================================================================
    Public Sub SetManualControl(ByVal sDCIn As Object, ByVal sDuration As String)
        ' sduration times are in ddd:hh:mm
        Dim iZone As Short
        ' Puts the first zone whose device code matches sDCIn, ignoring case, under manual control
        ' for the given duration. Setup versions 0 and 1 and an empty code do nothing, and a code
        ' with no matching zone changes nothing.
        Dim sDC As String
        Dim arrDuration() As Integer
        Dim sDevice As String

        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Or sDCIn = "" Then Exit Sub

        sDevice = CStr(sDCIn).ToUpper

        For iZone = 0 To RTData.rtiZoneUbound
            sDC = RTData.rtsZoneDeviceCode(iZone)
            ' if manual timing is enabled and bad then fail quicker - may be a communication issue with motor valve
            ' Handle case where there is already a manual for the same zone that was interrupted from writing
            If sDC <> "" AndAlso sDevice = sDC.ToUpper Then
                ' Save if Automatically watered today before clearing watered today flag
                If Not Rain8Module.Override() Then
                    ' Unless override is active, the automatic watering result is copied to the
                    ' auto fields before WateredToday is cleared, so the manual run does not erase
                    ' it.
                    RTData.rtbZoneAutoWateredToday(iZone) = RTData.rtbZoneWateredToday(iZone)
                    RTData.rtnZoneAutoRunTime(iZone) = RTData.rtnZoneRunTime(iZone)
                End If
                RTData.rtbZoneWateredToday(iZone) = False
                If GlobalData.hs.DeviceStatus(sDevice) = DeviceStatus.DISABLED Then
                    ' Bug? need to change status so device on since if we don't the ontime will
                    ' always be the old time.
                    GlobalData.hs.SetDeviceStatus(sDevice, DeviceStatus.OFF_)
                    Database.SaveDeviceToDB(sDevice)
                End If
                ' Manual control is enabled and any earlier failure cleared before the duration is
                ' stored.
                RTData.rtbZoneManualEnable(iZone) = True
                RTData.rtbZoneManualFailed(iZone) = False
                ' Parse out the minutes and seconds
                arrDuration = Sprinklers.MinutesAndSeconds(sDuration)
                ' MinutesAndSeconds returns the minutes in element 0 and the seconds in element 1.
                RTData.rtiZoneManualDuration(iZone) = arrDuration(0)
                RTData.rtiZoneManualDurationSeconds(iZone) = arrDuration(1)
                ' Puts the zone under manual control, as the pages and host events do after arming a zone.
                RTData.oRealTimeClass.CheckManualControl(iZone)

                ' Only the first matching zone is handled.
                Exit For
            End If
        Next
    End Sub
    ' =====================================================================================
    ' VideoAsp
    ' This routine is called whenever the video page is created on the Homeseer client
    ' =====================================================================================
    Public Function VideoAsp(ByVal RequestObject As Object, ByVal ResponseObject As Object) As String
        ' =====================================================================================
        Dim iLoop As Integer ' used to parse reguest object for values
        ' Used in two ways. With no request object it returns a status string; with one, the
        ' request carries the parent path, the response carries a timeout setting, and an empty
        ' string is returned.
        Dim sSkipText As String
        Dim sReturn As String

        Try
20:
            If RequestObject Is Nothing Then
                ' Whenever IUT is being called for the first time and RequestObject is still Null, OK to change page.
30:
                ' Within 180 seconds of the last parent-path call, or when the setup version is 0,
                ' both skip values are reported as 2 instead of device status.
                If RTData.rtiVersion = 0 Or DateDiff(DateInterval.Second, dLoadTime, Now) < 180 Then
40:
                    sSkipText = "2,2"
50:
                Else
60:
                    sSkipText = GlobalData.hs.DeviceStatus(RTData.rtsHouseCode & 87) & "," & GlobalData.hs.DeviceStatus(RTData.rtsHouseCode & 88)
70:
                End If
80:
                ' The result is the status of device 53, the two skip values, then the notify and
                ' clear-notify flags, comma separated; both flags are cleared after reading, so
                ' each is reported once.
                sReturn = GlobalData.hs.DeviceStatus(RTData.rtsHouseCode & 53) & "," & sSkipText & "," & GlobalData.gNotifyMessage & "," & GlobalData.gClearNotifyMessage
90:
                GlobalData.gNotifyMessage = False
100:
                GlobalData.gClearNotifyMessage = False
                Return sReturn
            Else

                ' Determine Separator from HS parent
                GlobalData.Slash = "\"
                RTData.rtbService = False

130:
                ' An empty parent path marks a service run; a path containing a forward slash
                ' switches the separator to /, which also changes gSprinklerLinks.
                GlobalData.gParentPath = RequestObject
                If GlobalData.gParentPath = "" Then
                    RTData.rtbService = True

                ElseIf InStr(GlobalData.gParentPath, "/") > 0 Then
                    GlobalData.Slash = "/"
                End If
                GlobalData.gSprinklerLinks = "dalraTo" & GlobalData.Slash & "branelorSprinkler_links.htm"
140:
                dLoadTime = Now
                ' -1 keeps the timeout off, any other value below 5 becomes 50,000, and values of
                ' 5 or more are multiplied by 10,000, so 12 gives 120,000. A non-numeric value
                ' also gives -1.
                If IsNumeric(ResponseObject) Then

                    iLoop = Val(ResponseObject)
                    If iLoop = -1 Then
                        RTData.rtiSocketTimeout = -1
                    ElseIf iLoop < 5 Then
                        RTData.rtiSocketTimeout = 50000
                    Else
                        RTData.rtiSocketTimeout = iLoop * 10000
                    End If
                Else
                    RTData.rtiSocketTimeout = -1
                End If
120:
                VideoAsp = ""
            End If

        Catch ex As Exception
220:
            Common.hsWritelogEx("dalraTo", "VideoAsp Error", ex.Message)
            VideoAsp = ""
        End Try

    End Function
    Public Sub VREvent()

    End Sub
    Public Function ScheduledMinutes(ByVal sDC As String) As Int32
        ' Both minute queries return 0 for an empty device code and pass the code upper-cased to
        ' Common.
        If sDC = "" Then Return 0
        Return Common.ScheduledMinutes2(sDC.ToUpper)
    End Function
    Public Function RemainingMinutes(ByVal sDC As String) As Int32
        If sDC = "" Then Return 0
        Return Common.RemainingMinutes2(sDC.ToUpper, "")
    End Function

    Public Function OverallStatus(ByVal bStripHTML As Boolean) As String
        ' Builds a one-line system summary. When device 53 is off it names the zone with the
        ' earliest predicted automatic start; when on, the first zone whose device is on and the
        ' minutes left. With bStripHTML false the text is wrapped in a table cell after a spacer
        ' and a status icon. Exceptions return an empty string.
        Dim iPos As Int16
        Dim MinTime As Date
        Dim bSystemOn As Boolean
        Dim iIndex As Int16
        Dim iReturn As Integer
        Dim sReturn As String

        Try
20:
            Using oFastString As New FastString
30:
                With oFastString
40:
                    If Not bStripHTML Then
                        .Add("<table><td>")
50:
                        .Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='")
60:
                        ' The spacer is two pixels wider than the configured icon size.
                        .Add(Val(GlobalData.iconPixels) + 2)

70:
                        .Add("'><img alt='Overall Status' src='/")
80:
                        .Add("dalraTo") ' Required to add slash
90:
                        .Add("/Images/")
100:

                    End If

110:
                    bSystemOn = GlobalData.hs.isOn(RTData.rtsHouseCode & 53)
120:
                    If Not bSystemOn Then
130:
                        If RTData.rtbDebugLog Then
140:
                            Common.hsWritelog("dalraTo Debug", "Overall Status PredictNextWaterTime")
150:
                        End If
160:
                        ' Predictions are refreshed before GlobalData.dZoneAutoTime is scanned.
                        SprinklerASP.PredictNextWaterTime()
170:
                        ' Only times before 1 January 2050 count; the earliest wins and ties keep
                        ' the lower zone index. No qualifying zone gives Unknown.
                        MinTime = #1/1/2050#
180:
                        iIndex = -1
190:
                        For iPos = 0 To RTData.rtiZoneUbound
200:
                            If GlobalData.dZoneAutoTime(iPos) < MinTime Then
210:
                                iIndex = iPos
220:
                                MinTime = GlobalData.dZoneAutoTime(iPos)
230:
                            End If
240:
                        Next
250:

                        If Not bStripHTML Then
260:
                            .Add("SprinklerOff")
270:
                            .Add(GlobalData.iconSize)
280:
                        End If
290:

                        If iIndex = -1 Then
300:
                            .Add("Unknown")
310:
                        Else
320:
                            ' Reads as the device code, the host device name in brackets or
                            ' Unknown when the device is not found, then at and the formatted
                            ' time.
                            .Add(RTData.rtsZoneDeviceCode(iIndex))
330:
                            .Add(" (")
340:
                            iReturn = GlobalData.hs.DeviceExists(RTData.rtsZoneDeviceCode(iIndex))
350:
                            If iReturn = Homeseer.HomeseerHSEvent.EVENT_DEVICE_NOT_FOUND Then
360:
                                .Add("Unknown")
370:
                            Else
380:
                                .Add(GlobalData.hs.GetDevice(iReturn).name)
390:
                            End If
400:
                            .Add(") at ")
410:
                            .Add(StatusASP.ShowDate(MinTime))
420:
                        End If
430:
                    Else
440:
                        ' When no zone device is on, zone index 0 is reported.
                        iIndex = 0
450:
                        For iPos = 0 To RTData.rtiZoneUbound
460:
                            If GlobalData.hs.IsOn(RTData.rtsZoneDeviceCode(iPos)) Then
470:
                                iIndex = iPos
480:
                                Exit For
                            End If
500:
                        Next
510:
                        If Not bStripHTML Then
520:
                            .Add("SprinklerOn")
530:
                            .Add(GlobalData.iconSize)
540:
                        End If
550:
                        .Add(RTData.rtsZoneDeviceCode(iIndex))
560:
                        .Add(" (")
570:
                        iReturn = GlobalData.hs.DeviceExists(RTData.rtsZoneDeviceCode(iIndex))
580:
                        If iReturn = Homeseer.HomeseerHSEvent.EVENT_DEVICE_NOT_FOUND Then
590:
                            .Add("Unknown")
600:
                        Else
610:
                            .Add(GlobalData.hs.GetDevice(iReturn).name)
620:
                        End If
630:
                        .Add(") with ")
640:
                        ' Minutes left come from slot 8 of rtiAreaMinutesRemaining.
                        .Add(RTData.rtiAreaMinutesRemaining(8))
650:
                        .Add(" Minutes Left")
660:
                    End If
670:
                    If Not bStripHTML Then
680:
                        .Add("</td></table>")
690:
                    End If
700:
                    sReturn = .Value
                    .Dispose()
720:

                End With
            End Using

            Return sReturn
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Loads an alternate settings file through OtherASP and returns its success flag.
    ''' </summary>
    Public Function LoadSettings(ByVal sFile As String) As Boolean
        ' Not used by rest of application, but forced by the interface

        Return OtherASP.LoadAlternateIni(sFile)
    End Function
    Public Function PageTitle() As String

        Return ""
    End Function
    ''' <summary>
    ''' Wrapper over Common.StripHTML, the same stripping used for the version log entry.
    ''' </summary>
    Public Function RemoveHTML(ByVal s As String) As String

        RemoveHTML = Common.StripHTML(s)

    End Function
    ' ====================================================================================
    ' Helper routine to move parameters from System<xxx>.ini to site.ini to site.db
    ' xxx can be anything eg Master, Interview, Program etc. 
    ' Master.ini seems to have been dropped so chan to site.ini in stages.
    ' ====================================================================================
    Private Sub MoveIni(ByVal sGroup As String, ByVal sFile As String)
        ' Moves one section from dalraTo.ini into a separate ini file in Config. Exits at once
        ' when the target file exists, so the move happens at most once per target.
        Dim sKey() As String
        Dim iLoop As Integer
        Dim oIniFile As IniTool
        ' Open site.ini first
        Dim sConfigPath As String = GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash
        ' Check if we have already moved data
        If IO.File.Exists(sConfigPath & sFile) Then
            ' done
            Exit Sub
        End If
        ' The upgrade copy is made only when none exists yet and the source file is present.
        If Not IO.File.Exists(sConfigPath & "Upgrade_dalraTo.ini") Then
            ' Not yet upgraded - need to do as dll is installed before the new setup is written
            If IO.File.Exists(sConfigPath & "dalraTo.ini") Then
                ' For upgrades. Create back-up that we could revert to
                ' dalraTo.ini will written when old interface is stopped (in 4 lines)
                IO.File.Copy(sConfigPath & "dalraTo.ini", sConfigPath & "Upgrade_dalraTo.ini")
            End If
        End If
        Dim sDalraToSection As IniTool
        sDalraToSection = New IniTool
        sDalraToSection.Load(sConfigPath & "dalraTo.ini")
        ' Move parameters
        sKey = sDalraToSection.Keys(sGroup)
        oIniFile = New IniTool
        oIniFile.Load(sConfigPath & sFile)
        ' Keys gives Nothing for a missing section; the target is then saved without new keys and
        ' the section removal still runs.
        If Not sKey Is Nothing Then
            For iLoop = 0 To sKey.Length - 1
                Dim sValue As String = sDalraToSection.Read(sGroup, sKey(iLoop), "")
                oIniFile.WriteKey(sGroup, sKey(iLoop), sValue)
            Next
        End If
        ' Remove section from db file
        oIniFile.Save()
        ' The target is saved before the section is removed from the source, so a failure in
        ' between leaves the values in both files rather than neither.
        sDalraToSection.RemoveSection(sGroup)
        sDalraToSection.Save()
        sDalraToSection = Nothing
        oIniFile = Nothing
    End Sub
End Class
