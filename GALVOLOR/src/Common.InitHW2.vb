Imports Scheduler

Partial Module Common
    ''' <summary>
    ''' Resets run-time state, loads settings, and builds valve classes, status devices, weather
    ''' sources and web links. Returns "" on success. On any exception it logs the message and
    ''' returns text starting with "dalraTo InitHW Error", so callers must test the
    ''' returned string rather than catch.
    ''' </summary>
    Public Function InitHW2(ByVal Port As Integer) As String
        Dim i As Short
        Dim Index As Short, Index0 As Short
        Dim Index2 As Short
        Dim bChanged As Boolean
        ' Holds the DeviceExists result, where a negative value means the device is absent. The
        ' status loop treats any negative value as missing, while the override check tests for -1
        ' only.
        Dim thisDevice As Integer
        Dim sResult As String
        ' Late-bound Object. obj.Misc, obj.Location and obj.IoType are resolved only at run time,
        ' so a member mismatch fails only when that branch executes.
        Dim obj As Object

        ' A single Try covers the whole routine, so any exception skips every remaining step.
        ' State already reset above stays reset, and nothing is rolled back.
        Try

        'make sure tcp client has been created so it can respond to incoming tcp requests
        If RTData.oTCPClient Is Nothing Then
            ' Created only when missing, so calling this routine again keeps the existing client
            ' instead of replacing it.
            RTData.oTCPClient = New TCPClient
        End If

        ' Set true here and cleared at the end of both the success and the failure path. Any new
        ' early Return has to clear this flag and bTimer1Busy as well.
        RTData.rtbInitializationActive = True
20:     RTData.rtdStartUpTime = Now()

30:     GlobalData.bStartupInit = True

40:     GlobalData.gPeriodicTimerCyclePending = False

        GlobalData.gPictureMismatchReported = False
50:     GlobalData.bInitBusy = True
60:     GlobalData.bTimer1Busy = True
70:     GlobalData.gTestMonitor = 0

        'always assume control by sprinkler system
        RTData.rtbInternalValveCommand = False

80:     GlobalData.WeatherSensorObjectCollection = New Dictionary(Of String, Sensor)(StringComparer.CurrentCultureIgnoreCase)

90:     RTData.rtoZoneKeyDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

100:    Dim rtoZoneAliasDictionary As New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

120:    GlobalData.PictureDictionary = New Dictionary(Of String, PictureInfo)(StringComparer.CurrentCultureIgnoreCase)

140:    RTData.rtoAliasDictionary = New Dictionary(Of String, Short)(StringComparer.CurrentCultureIgnoreCase)
        ' Like the dictionaries around it, this is rebuilt on every call, which drops entries from
        ' any earlier initialization. Keys compare case-insensitively under the current culture,
        ' so names that differ only in case share one entry.
        RTData.HS3DeviceControlDictionary = New Dictionary(Of String, Integer())(StringComparer.CurrentCultureIgnoreCase)
150:    RTData.rtoXapReportingDictionary = New Dictionary(Of String, xAPReport)(StringComparer.CurrentCultureIgnoreCase)
170:    RTData.rtoControlDeviceDictionary = New Dictionary(Of String, Boolean)(StringComparer.CurrentCultureIgnoreCase)
190:    RTData.rtoBSCDeviceDictionary = New Dictionary(Of String, Collection)(StringComparer.CurrentCultureIgnoreCase)
210:    GlobalData.ReversertoAliasDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

220:    RTData.rtoValveDictionary = New Dictionary(Of String, Short)(StringComparer.CurrentCultureIgnoreCase)
230:    RTData.rtoPumpDictionary = New Dictionary(Of String, List(Of Short))(StringComparer.CurrentCultureIgnoreCase)
        ' Emptied on each start, so no zone is recorded as running or failed until new commands
        ' are issued.
        RTData.rtsZonesRunningList = New List(Of String)
        RTData.rtsValveFailureList = New List(Of String)
231:    RTData.rtoRain8NetIndexDictionary = New Dictionary(Of String, Short)(StringComparer.CurrentCultureIgnoreCase)
240:    RTData.rtoFertDictionary = New Dictionary(Of String, List(Of Short))(StringComparer.CurrentCultureIgnoreCase)

250:    GlobalData.Rain8UnitDictionary = New Dictionary(Of String, Rain8Device)(StringComparer.CurrentCultureIgnoreCase)
260:    GlobalData.Rain8DeviceDictionary = New Dictionary(Of String, Rain8Device)(StringComparer.CurrentCultureIgnoreCase)
270:    GlobalData.X102Dictionary = New Dictionary(Of String, Rain8Device)(StringComparer.CurrentCultureIgnoreCase)
271:    GlobalData.RegisterURLList = New List(Of String)
280:    RTData.rtoStationDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
290:    RTData.rtoHomeseerDeviceDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

310:    GlobalData.Rain8NetXapResponseDictionary = New Dictionary(Of String, xAPStatusRequest)(StringComparer.CurrentCultureIgnoreCase)
320:    GlobalData.gBSCCollection = New Generic.Queue(Of xapQueuedMessage)
330:
340:    RTData.rtoX10Collection = New Queue

350:

370:    GlobalData.gIEBusy = False
380:    RTData.rtbRain8NetCommTest = False
390:    RTData.rtbRain8UPBCommTest = False
        RTData.rtbEtherRainCommTest = False
400:    RTData.rtiUseIEMode = 0
410:    GlobalData.gEnableVoice = False
420:    GlobalData.gLastServerIP(0) = ""
        ' Both entries are written, so gLastServerIP needs at least two elements.
        GlobalData.gLastServerIP(1) = ""

        ' Stays false through device, Homeseer and rain setup, and is set true only after
        ' ExpectedRain.
        RTData.rtbControlSystemSetupComplete = False
        GlobalData.gShutdown = False
        ' Each start begins as master, with both role counters cleared below.
        GlobalData.gMaster = True


        GlobalData.gSecondaryCount = 0
        GlobalData.gPrimaryCount = 0
        GlobalData.gConnectCountX10 = 0

        RTData.rtbWeatherASPActive = False
        RTData.rtiTemporaryRestriction = -1
        RTData.rtiMonitorDetectedState = MonitorDetectedStateEnum.None

        ' Standalone keeps settings and web settings in one file, while under the server they are
        ' split. Many reads below name dalraTo.ini directly, so they do not follow this
        ' choice.
        If RTData.rtbParentIsStandAlone Then
            GlobalData.gSettingsFile = "dalraTo.ini"
            GlobalData.gWebSettingsFile = "dalraTo.ini"
        Else
            GlobalData.gSettingsFile = "settings.ini"
            GlobalData.gWebSettingsFile = "web_settings.ini"
        End If


600:    RTData.rtsModuleType = Split("NET,RF,X10,X10-2,HS,UPB,ETHER", ",")
610:    RTData.rtsArrHC = Split("M,N,O,P,C,D,A,B,E,F,G,H,K,L,I,J", ",")
620:    RTData.rtsArrUC = Split("1,9,3,11,2,10,4,12,0,0,0,0,0,0,0,0,5,13,7,15,6,14,8,16", ",")

630:    sResult = GlobalData.hs.GetIniSetting("Interview", "InterviewComplete", "false", "dalraTo_Interview.ini")

        ' Only the text "true", in any letter case, marks the interview complete. A missing, empty
        ' or different value leaves it incomplete.
        If sResult <> "" AndAlso sResult.ToLower = "true" Then
            GlobalData.gInterviewComplete = True
        Else
            GlobalData.gInterviewComplete = False
        End If

640:    GlobalData.gHSDelimiter = GlobalData.hs.GetIniSetting("Homeseer Devices", "HSDelimiter", ",", "dalraTo.ini")
650:    GlobalData.gKeyChanged = (GlobalData.hs.GetIniSetting("RAIN8SETUP", "ValveKeyChanged", "", "dalraTo.ini") <> "")




        'Startup Progress=====================================================================================================
660:
670:    StartupProgress(10, "Load Devices")
        'Startup Progress=====================================================================================================

        'Initialize devices based on setup wizard
680:    InitDevices()

        'Startup Progress=====================================================================================================
690:    RTData.rtsOverrideDeviceCode = RTData.rtsHouseCode & 95
700:    RTData.rtsSeasonalDeviceCode = RTData.rtsHouseCode & 20

710:    StartupProgress(20, "Create Reference Dictionary")
        'Startup Progress=====================================================================================================

        'Determine actual number of rain8net units that are actively controlling
720:    RTData.rtiRain8NetMasterUbound = CShort(Val(GlobalData.hs.GetIniSetting("RAIN8SETUP", "Rain8NetMasterModules", "0", "dalraTo.ini")))

730:    If RTData.rtiRain8NetMasterUbound > 0 Then
            'array dimension is always one less than number of elements

740:        RTData.rtiRain8NetMasterUbound = CShort(RTData.rtiRain8NetMasterUbound - 1)
750:    End If

760:    GlobalData.gRain8NetUnitsDefault = ItemizeLegacy(CShort(NetworkTypeEnum.Rain8Net))
        ' Computed after InitDevices, like the Rain8Net default just above.
        GlobalData.gEtherRainUnitsDefault = ItemizeLegacy(CShort(NetworkTypeEnum.EtherRain))

        'Instantiate rain8 and rain8 rf classes
        RTData.oRain8Class = New Rain8
        ' These instances must exist before the Init calls on them further down (InitRain8Net,
        ' InitEtherRain, InitRain8UPB, InitRain8RFX10), so keep this block ahead of those calls.
        RTData.oEtherClass = New EtherRain
        RTData.oRain8UPBClass = New Rain8UPB
        RTData.oRain8X10Class = New Rain8RFX10
        RTData.oCM11AClass = New CM11A
        RTData.oW800Class = New W800
        RTData.oCrestronClass = New Crestron

        'Determine configuration of Rain8Net and populate array to determine number of Rain8net blocks and valves per block
770:    ReDimRain8Net()

780:    BuildRain8Dictionary()


790:    RTData.rtsRain8HouseCode = GetHouseCode("Rain8")


        'Check existence of devices listed in Wiring
800:    If True = True OrElse RTData.rtbParentIsStandAlone = False OrElse GlobalData.gInterviewComplete = False Then
810:        ConfirmDevicesExist()
820:    End If


830:    If RTData.rtbParentIsStandAlone = False Then
840:        GlobalData.hs.InitDevices()
850:    End If

        ' Device codes are the house code text followed by the number, for example "A" & 23 gives
        ' "A23".
        GlobalData.hs.SetDeviceStatus(RTData.rtsHouseCode & 23, DeviceStatus.OFF_)

        'Only way to save a key value into the .ini file is through the save command. 
        'This assembly version is not included in the HSPI version. It is also not included in the wizard version
        'However, it is imperative to add this key to facilitate debugging
        '-----------------------------------------------------------

870:    GlobalData.hs.SaveIniSetting("Version", "ReleaseVersion", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString, "dalraTo.ini")


880:    Try
890:        If "1.234" < 2 Then
900:            RTData.rtsDecimal = "."
910:        Else
920:            RTData.rtsDecimal = ","
930:        End If
            'Decode decimal setting to avoid decimal conversion errors in the downstream errors.
        Catch ex As Exception
950:        RTData.rtsDecimal = "."
970:    Finally
            'avoid throwing exception here..leave default of "."
        End Try

980:    RTData.rtiLastRestriction = -1
990:    GlobalData.gLastWeather = Now
1000:   GlobalData.gLastForecast = Now
1010:   RTData.rtdLastAWSDate = #1/1/2000#
1020:   RTData.rtdLastNWSDate = RTData.rtdLastAWSDate
1030:   RTData.rtdLastEPADate = RTData.rtdLastAWSDate
1040:   RTData.rtdLastNWSBackupDate = RTData.rtdLastAWSDate
1050:   RTData.rtdLastEPABackupDate = RTData.rtdLastAWSDate

1060:   For i = 0 To 3
1070:       RTData.rtdLastInternalAWSDate(i) = RTData.rtdLastAWSDate
1080:   Next

1090:   GlobalData.iLastRainDay = CShort(Val(Replace(GlobalData.hs.GetIniSetting(GlobalData.SensorDatabaseGroup, "LastRainDay", "0", "dalraTo.ini"), ControlChars.Quote, "")))

1100:
1110:

1120:   RTData.rtiPreviousWindMinutes = -1

1130:

1140:   RTData.rtiTemperature = CShort(GlobalData.hs.DeviceValue(RTData.rtsHouseCode & 69) / 100)
1150:   RTData.rtbASPStop = GlobalData.hs.isOn(RTData.rtsHouseCode & 26)
1160:   RTData.rtbASPManualStop = False


1170:   TraceMessage("InitHW 460", False, False)
        '-----------------------------------------------------------
        'Startup Progress=====================================================================================================
1180:   StartupProgress(30, "Variables Init")
        'Startup Progress=====================================================================================================

        'Initialize custom gArea(i) array to an empty string that uniquelt defines whether or not an action should be taken
        For Index = 0 To 7
            ' Areas are indexed 0 to 7 here and in the other per-area loops of this routine, so
            ' these arrays need at least eight elements.
            GlobalData.gAreaName(Index) = ""
        Next

        'set up asp functions 
        'these procedures set up asp functions

1190:   ASPIni()

        'Touch Prediction Timer in seconds is six times the number of zones plus some padding
1200:   RTData.rtiTouchPredictionSeconds = CInt(RTData.rtiZoneUbound * 6)

        'begin basic initialization and setup objects
1210:   TraceMessage("InitHW 470", False, False)

        'Misc Control System Initiatlization
1220:   For Index0 = 0 To 7
1230:       RTData.rtiAreaMinutesRemaining(Index0) = 0
            RTData.rtbAreaWaterUseExceeded(Index0) = False
1240:   Next
        ' rtiAreaMinutesRemaining has one slot more than the eight areas handled in the loop, and
        ' index 8 is reset separately right after it.
        RTData.rtbWaterUseExceeded = False
1231:   RTData.rtiAreaMinutesRemaining(8) = 0

        'Initialize ASP command scripts used to manually trigger and control zone and area outputs from the ASP
        Dim hc As String = RTData.rtsHouseCode
        Dim HCCount1 As Short
1490:   For i = 0 To RTData.rtsStatusDevices.Length - 1

            'substitute number portion for 1 through xx
1500:       HCCount1 = CShort(i + 1)

            'support naming device in alternate hc if house code1 is in use
            If HCCount1 > 99 Then
                ' From the first status device past 99 onward, hc stays rtsHouseCode2 for the rest
                ' of the loop. The area handling below requires the main house code, so it no
                ' longer runs for those devices.
                ' Entry 99 is unused; entry 100 + j is zone j's moisture sensor, rtsHouseCode2 & (j + 1).
                If i = 99 Then Continue For
                HCCount1 = CShort(i - 99)
                hc = RTData.rtsHouseCode2
            End If

1510:       thisDevice = GlobalData.hs.DeviceExists(hc & HCCount1)
            ' Traces the loop index, the device code and the raw DeviceExists result.
            TraceMessage("InitHW 1480." & CStr(i) & " " & hc & HCCount1 & "=" & thisDevice, False, False)

1520:       If thisDevice < 0 Then
1530:           obj = NewStatusDevice(hc & HCCount1, RTData.rtsStatusDevices(i))

1540:           If rtoZoneAliasDictionary.ContainsKey(RTData.rtsStatusDevices(i)) Then
                    ' HS3 sets the location through oHS, while older hosts set the property on the
                    ' device object.
                    If GlobalData.HS3 Then
1550:                   GlobalData.oHS.Device_Location(obj) = rtoZoneAliasDictionary.Item(RTData.rtsStatusDevices(i))
                    Else
1551:                   obj.Location = rtoZoneAliasDictionary.Item(RTData.rtsStatusDevices(i))
                    End If
1560:           End If
1570:       Else
1580:           obj = GlobalData.hs.GetDevice(thisDevice)

1590:       End If

            'special processing for area devices
1600:       If Not obj Is Nothing And hc = RTData.rtsHouseCode Then


1610:           If (HCCount1 >= 45 And HCCount1 <= 53) Or HCCount1 = 22 Or (HCCount1 = 92 Or HCCount1 = 93) Then

                    ' The HS3 path changes bit &H10 through oHS and adds on/off buttons. The older
                    ' path edits Misc and IoType on the device object directly. Only device
                    ' numbers 22, 45 to 53, 92 and 93 under the main house code reach this block.
                    If GlobalData.HS3 Then
1620:                   GlobalData.oHS.Device_Misc_Clear(obj) = &H10
                        GlobalData.oHS.Device_OnOff_Buttons(obj)

                    Else
                        'set misc field to allow dim off events to be triggered as on off events
                        'this only works in homeseer 2.112 and later versions
1621:                   obj.Misc = obj.Misc And Not &H10
1630:                   obj.IoType = 1S
                    End If
1640:           End If

1650:       End If
1660:   Next i

        TraceMessage("InitHW 1660", False, False)

        'HSPI OK
1670:
        'if override not in use, mark this way with its status device.
1680:   thisDevice = GlobalData.hs.DeviceExists(RTData.rtsOverrideDeviceCode)
1690:   If thisDevice = -1 Then
            'device doesn't yet exist
1700:       NewStatusDevice(RTData.rtsHouseCode & 95, "Manual Override")
1710:   Else
1720:       obj = GlobalData.hs.GetDevice(thisDevice)

            ' Only an override device that already exists gets bit &H10 set here. One just created
            ' by NewStatusDevice is left as that call made it.
            If GlobalData.HS3 Then
1730:           GlobalData.oHS.Device_Misc_Set(obj) = &H10
            Else
1731:           obj.Misc = obj.Misc Or &H10
            End If


1740:   End If
1750:   obj = Nothing

        'Initialize weather related variables
1800:   GlobalData.sSeasonalAverageAction = "0"

        'Initialize notification variable to avoid repeated dispatch of a message
1810:   GlobalData.dNotificationTime = #1/1/2000#

        'Initialize Polling Status
1820:   GlobalData.gPollingForUnits = False

        'Initialize Rain8Rf Port Opened Staus
1830:   GlobalData.gRain8RFPortOpened = False
1840:   GlobalData.gRain8X10PortOpened = False

        'Initialize Rain8Programming Port Opened Status
1850:   GlobalData.gRain8ProgrammingPortOpened = False
1860:   GlobalData.gUPBPIMInitialized = False

        'Initialize last valve command to acknowledge communication
        For i = 0 To GlobalData.gLastValveCommandAcknowledged.Length - 1
1870:       GlobalData.gLastValveCommandAcknowledged(i) = 0
        Next i

1880:   GlobalData.gInternallyCommandedStatus = -1


1890:   TraceMessage("InitHW 590", False, False)

        '-----------------------------------------------------------
        'HSPI OK
        'Startup Progress=====================================================================================================
1900:   StartupProgress(40, "Rain8Net/UPB Modules Init")
        'Startup Progress=====================================================================================================

        'Initialize Rain8
1910:   RTData.oRain8Class.InitRain8Net()

1911:   RTData.oEtherClass.InitEtherRain()

        'initialize EtherRain found status array
601:    For Index2 = 0 To RTData.rtiEtherRainMasterUbound
            ' The upper bound is inclusive, so gEtherRainFound needs at least
            ' rtiEtherRainMasterUbound + 1 elements.
            GlobalData.gEtherRainFound(Index2) = 0
        Next

        'Initialize Rain8UPB
1960:   RTData.oRain8UPBClass.InitRain8UPB()


        '-----------------------------------------------------------
        'HSPI OK
1970:   TraceMessage("InitHW 600", False, False)

        'Startup Progress=====================================================================================================
1980:   StartupProgress(50, "Rain8X10 Init")
        'Startup Progress=====================================================================================================

        'Initialize Rain8RFx10
1990:   RTData.oRain8X10Class.InitRain8RFX10()


2000:   TraceMessage("InitHW 610", False, False)


        'Setup Homeseer Link and register with HS
2010:   If (RTData.rtbParentIsStandAlone = False Or False) Then
            'Startup Progress=====================================================================================================
2020:       StartupProgress(60, "Homeseer Init")
            'Startup Progress=====================================================================================================


            'startup
2030:       RTData.oCommAndTimer.InitHomeseerApp()


2040:   End If

2050:   TraceMessage("InitHW 640", False, False)

2070:   GlobalData.pendingRequests = 0
2080:   GlobalData.maxPendingRequests = 1

        'Initialize Historic rain arrays for rain day
2090:   ExpectedRain()

        'final initializations
        'use database setting

2100:   RTData.rtbControlSystemSetupComplete = True
2110:   RTData.rtbReEvaluateWaterNow = False
2120:   RTData.rtbEvaluateWaterNowActive = False

2130:   For i = 0 To 7
2140:       RTData.rtiAreaTemporaryRestriction(i) = -1
2150:       RTData.rtsAreaCurrentZone(i) = ""
2160:       RTData.rtsAreaNextZone(i) = ""
2170:       RTData.rtsAreaLastZone(i) = ""
            'if override, reset initial status of area to just go by date
2180:       If (Rain8Module.Override) Then
2190:           RTData.rtiAreaNextStartTime(i) = RTData.rtiAreaStartTime(i, 0)
2200:           RTData.rtiAreaNextStartTimeRestart(i) = RTData.rtiAreaStartTime(i, 0)
2210:           RTData.rtiAreaTimeSlotRestart(i) = 0
2220:           RTData.rtnAreaNextStartDuration(i) = RTData.rtnAreaDurationTime(i, 0) * RTData.rtnDurationFactor
2230:       End If
2240:       RTData.rtbAreaMeasuredThresholdReached(i) = False
2250:       RTData.rtiAreaWaterLevel(i) = 0
2260:       RTData.rtbAreaContinuousWaterUseExceeded(i) = False
2270:   Next

2280:   RTData.rtdLastEvaluationTime = Now

2290:   RTData.rtdPreviousTurnOnTime = Now
2300:   RTData.rtbNotificationOfAreaStarting = False
2310:   RTData.rtbDelayedStart = False
2320:   RTData.rtdNotificationTime = #1/1/2000#
2330:   RTData.rtiActiveArea = -1
2340:   RTData.rtbReportETStatus = False


2360:   TraceMessage("InitHW 840", False, False)


        'Startup Progress=====================================================================================================
2370:   StartupProgress(70, "Weather Init")
        'Startup Progress=====================================================================================================

2380:   TraceMessage("InitHW 850", False, False)

        'open and connect weather NWS library
2390:   InitNWS()
        'open and connect weather WUForecast library 
2400:   InitWeatherWUForecast()

2410:   TraceMessage("InitHW 860", False, False)


        'read in coordinates from help file
2420:   ReadHelp()

2430:   TraceMessage("InitHW 870", False, False)
        'ETUpdate sets up next possible ET update time to be four hours from now.
2440:   RTData.rtnET = RTData.oRealTimeClass.ComputeLastHourEvaporation

2450:   TraceMessage("InitHW 880", False, False)
2460:

2470:   If GlobalData.gTwipsPerPixel < 14.5 And Val(GlobalData.gTableWidth) < 700 Then
2480:       GlobalData.gMaxTextBoxSize = "70"
2490:   Else
2500:       GlobalData.gMaxTextBoxSize = "90"
2510:   End If

        ' Links are built and registered only when running under the server; standalone skips the
        ' whole block.
        If RTData.rtbParentIsStandAlone = False Then

2530:       RTData.oHSLink = New HSLinkClass
2570:       RTData.oConfigLink = New ConfigLinkClass

            ' HS3 takes short link names, while other hosts take page paths under
            ' /dalraTo/.
            If GlobalData.HS3 Then
2540:           RTData.oHSLink.link = "statuslink"
2580:           RTData.oConfigLink.link = "configlink"

2520:       Else
2541:           RTData.oHSLink.link = "/dalraTo/dalraTo.asp?Page=hs"
2581:           RTData.oConfigLink.link = "/dalraTo/dalraTo.aspx?Page=config"
            End If

2550:       RTData.oHSLink.linktext = "dalraTo Status"
2560:       RTData.oHSLink.page_title = "dalraTo Status Pages"

2590:       RTData.oConfigLink.linktext = "dalraTo Setup"
2600:       RTData.oConfigLink.page_title = "dalraTo Setup Pages"

2610:       TraceMessage("InitHW 920", False, False)
2620:       If GlobalData.HS2 Then

2630:           GlobalData.hs.RegisterLinkEx(RTData.oHSLink, GlobalData.gParent)
2640:           GlobalData.hs.RegisterConfigLink(RTData.oConfigLink, GlobalData.gParent)
            Else
                ' HS2 registers both links against gParent, and HS3 registers only the config link
                ' through oHS. Any other host registers only the status link.
                If GlobalData.HS3 Then

2631:
2641:              GlobalData.oHS.RegisterConfigLink(RTData.oConfigLink)


2650:           Else
2660:               GlobalData.hs.RegisterLink(RTData.oHSLink)


2670:           End If


            End If


2680:       TraceMessage("InitHW 930", False, False)


2690:   End If

2700:   TraceMessage("InitHW 940", False, False)

2710:   GlobalData.gRoleTime = Now


2760:   TraceMessage("InitHW 950", False, False)


        'Note development note.  This process of creating the .ini file each time is not efficient.  
        'Instead initialize from file once and save changes in a global variable and write only if not already written
2770:   RTData.rtbPreviousModeIsAuto = Rain8Module.Override

2780:   TraceMessage("InitHW 960", False, False)

2790:   BuildPictureDictionary()

2800:   TraceMessage("InitHW 970", False, False)

2810:   MakeZoneThumbnails(False)
2820:   TraceMessage("InitHW 980", False, False)

2830:   GlobalData.bStartupInit = False


2840:   For Index = 0 To 7

2850:       RTData.rtiAreaWaterMeterAtMidnight(Index) = RTData.oRealTimeClass.MeasureWater(Index)
2860:       RTData.rtbAreaWaterMeterNotified(Index) = False

2890:   Next

2900:   TraceMessage("InitHW 990", False, False)

2910:   MakeControl("Allow Tomorrow", "")
2920:   TraceMessage("InitHW 1000", False, False)


2930:   MakeControl("Pause Program", "")
2940:   TraceMessage("InitHW 1010", False, False)

2950:   MakeControl("Resume Program", "")
2960:   TraceMessage("InitHW 1020", False, False)

2970:   MakeControl("Skip Tomorrow", "")
2980:   TraceMessage("InitHW 1030", False, False)


2990:   RTData.rtbSiteWaterMeterNotified = False
3000:   GlobalData.hs.SaveIniSetting("RAIN8SETUP", "ValveKeyChanged", "1", "dalraTo.ini")
3010:   GlobalData.gKeyChanged = True

3020:   GlobalData.nWeatherHawkMidnightRain = CSng(Val(GlobalData.hs.GetIniSetting("Homeseer Devices", "WeatherHawkMidnightRain", "0", "dalraTo.ini")))
3030:   GlobalData.nCSVMidnightRain = CSng(Val(GlobalData.hs.GetIniSetting("Homeseer Devices", "CSVMidnightRain", "0", "dalraTo.ini")))

3040:   PopulatePriorRain()


3050:   If RTData.rtiVersion = 0 Then
            'For ConArea Only.  (none of the common homeseer devices need leds)
3060:       SetHideProperty(77, Not RTData.rtbReportETStatus)
3070:       SetHideProperty(1, True)
3080:       SetHideProperty(3, True)

3090:       SetHideProperty(4, True)
3100:       SetHideProperty(5, True)
3110:       SetHideProperty(6, True)
3120:       SetHideProperty(7, True)
3130:       SetHideProperty(9, True)
3140:       SetHideProperty(10, True)

3150:       SetHideProperty(12, True)
3160:       SetHideProperty(13, True)
3170:       SetHideProperty(14, True)
3180:       SetHideProperty(15, True)
3190:       SetHideProperty(16, True)
3200:       SetHideProperty(17, True)
3210:       SetHideProperty(18, True)


3220:       SetHideProperty(20, True)
3230:       SetHideProperty(21, True)
3240:       SetHideProperty(23, True)
3250:       SetHideProperty(24, True)
3260:       SetHideProperty(25, True)
3270:       SetHideProperty(27, True)
3280:       SetHideProperty(26, True)

            'added new status device
3290:       SetHideProperty(28, True)
3300:       SetHideProperty(29, True)
3310:       SetHideProperty(30, True)
3320:       SetHideProperty(31, True)
3330:       SetHideProperty(32, True)
3340:       SetHideProperty(45, True)
3350:       SetHideProperty(46, True)
3360:       SetHideProperty(47, True)
3370:       SetHideProperty(48, True)
3380:       SetHideProperty(49, True)
3390:       SetHideProperty(50, True)
3400:       SetHideProperty(51, True)
3410:       SetHideProperty(52, True)
3420:       SetHideProperty(53, True)
3430:       SetHideProperty(54, True)
3440:       SetHideProperty(55, True)
3450:       SetHideProperty(56, True)
3460:       SetHideProperty(57, True)

3470:       SetHideProperty(58, True)
3480:       SetHideProperty(59, True)
3490:       SetHideProperty(60, True)
3500:       SetHideProperty(61, True)

3510:       SetHideProperty(63, True)
3520:       SetHideProperty(62, True)
3530:       SetHideProperty(64, True)
3540:       SetHideProperty(65, True)
3550:       SetHideProperty(66, True)


3560:       SetHideProperty(67, True)
3570:       SetHideProperty(68, True)
3580:       SetHideProperty(69, True)

3590:       SetHideProperty(70, True)

            'We delete some of the previously deleted controls below.  We bring them back for rain8 pro 
            ' nor rain8 rf. The status display for Rain8Pro and Rain8Rf passes back different information,
            ' and won't have an input selectrion box on manual override.

3600:       SetHideProperty(71, True)
3610:       SetHideProperty(72, True)
3620:       SetHideProperty(73, True)
3630:       SetHideProperty(74, True)
3640:       SetHideProperty(75, True)
3650:       SetHideProperty(76, True)
3660:       SetHideProperty(77, True)
3670:       SetHideProperty(78, True)
3680:       SetHideProperty(79, True)
3690:       SetHideProperty(80, True)
3700:       SetHideProperty(81, True)
3710:       SetHideProperty(82, True)
3720:       SetHideProperty(83, True)
3730:       SetHideProperty(84, True)
3740:       SetHideProperty(85, True)
3750:       SetHideProperty(86, True)
3760:       SetHideProperty(87, True)
3770:       SetHideProperty(88, True)
3780:       SetHideProperty(89, True)
3790:       SetHideProperty(90, True)

3800:       SetHideProperty(94, True)
3810:       SetHideProperty(95, True)

            'delete all valves from homeseer
3820:
            'now set up valve devices. These are the four basic valve dim command buttons
3830:       SetHideProperty(37, True)
3840:       SetHideProperty(38, True)
3850:       SetHideProperty(39, True)
3860:       SetHideProperty(40, True)
3870:       SetHideProperty(41, True)
3880:       SetHideProperty(42, True)
3890:       SetHideProperty(43, True)
3900:       SetHideProperty(44, True)

            ' Versions 0 and 1 both hide devices 33 to 44 and 96 to 99.
            SetHideProperty(33, True)
            SetHideProperty(34, True)
            SetHideProperty(35, True)
            SetHideProperty(36, True)

            SetHideProperty(96, True)
            SetHideProperty(97, True)
            SetHideProperty(98, True)
            SetHideProperty(99, True)

3910:   ElseIf RTData.rtiVersion = 1 Then

3920:       SetHideProperty(1, True)
3930:       SetHideProperty(9, True)
3940:       SetHideProperty(10, True)


3950:       SetHideProperty(23, True)
3960:       SetHideProperty(24, True)
3970:       SetHideProperty(25, True)
3980:       SetHideProperty(27, True)
3990:       SetHideProperty(26, True)

4000:       SetHideProperty(54, True)
4010:       SetHideProperty(55, True)
4020:       SetHideProperty(56, True)
4030:       SetHideProperty(57, True)

4040:       SetHideProperty(58, True)
4050:       SetHideProperty(59, True)
4060:       SetHideProperty(60, True)
4070:       SetHideProperty(61, True)

4080:       SetHideProperty(63, True)
4090:       SetHideProperty(62, True)
4100:       SetHideProperty(64, True)
4110:       SetHideProperty(65, True)
4120:       SetHideProperty(66, True)

4130:       SetHideProperty(70, True)


4140:       SetHideProperty(79, True)
4150:       SetHideProperty(80, True)
4160:       SetHideProperty(81, True)

4170:       SetHideProperty(83, True)
4180:       SetHideProperty(84, True)
4190:       SetHideProperty(85, True)

4200:       SetHideProperty(86, True)

4210:       SetHideProperty(95, True)

            'delete all valves from homeseer
4220:
            'now set up valve devices. These are the four basic valve dim command buttons
4230:       SetHideProperty(37, True)
4240:       SetHideProperty(38, True)
4250:       SetHideProperty(39, True)
4260:       SetHideProperty(40, True)
4270:       SetHideProperty(41, True)
4280:       SetHideProperty(42, True)
4290:       SetHideProperty(43, True)
4300:       SetHideProperty(44, True)

            SetHideProperty(33, True)
            SetHideProperty(34, True)
            SetHideProperty(35, True)
            SetHideProperty(36, True)

            SetHideProperty(96, True)
            SetHideProperty(97, True)
            SetHideProperty(98, True)
            SetHideProperty(99, True)
4310:   End If

        'HSPI version Test Init===========================================================================
        If RTData.rtbZoneMoistureSensorsUsed Then
            ' Runs from zone 0 through rtiZoneUbound inclusive, with device number j + 1, so zone
            ' 0 maps to 1. Under version 2 the flag is True only for zones with no soil sensor ID,
            ' and in every other version it is always True.
            For j As Short = 0 To CShort(RTData.rtiZoneUbound)
                If RTData.rtiVersion = 2 Then bChanged = (RTData.rtsZoneSoilSensorID(j) = "") Else bChanged = True
                SetHideProperty2(CShort(j + 1), bChanged)
            Next
        End If


        '----------------------------------------------------------------------------------------------------

        TraceMessage("InitHW 1031", False, False)
        ' Clamped to the range 0 to rtiWaterTankLevelMax. For example, a device value of -5
        ' becomes 0, and 150 with a maximum of 100 becomes 100. CInt rounds halves to the nearest
        ' even number.
        RTData.rtiWaterTankLevel = CInt(GlobalData.hs.DeviceValue(RTData.rtsHouseCode & 62))
        If RTData.rtiWaterTankLevel < 0 Then
            RTData.rtiWaterTankLevel = 0
        ElseIf RTData.rtiWaterTankLevel > RTData.rtiWaterTankLevelMax Then
            RTData.rtiWaterTankLevel = RTData.rtiWaterTankLevelMax
        End If

        AverageWater(30)

        TraceMessage("InitHW 1032", False, False)

        SyncDeviceToWiring()

        TraceMessage("InitHW 1033", False, False)

        'Longer term, the asp control should be a timer.  However, I set it up this way to re-use the existing asp shell and tested code.  
        'the timer method might be considered for future improvement.  The problems with it involved the way x10 and rain8net code interact
        'and are tested.  Varables are not declared and event handing is not standardized.

        '--------Initialize TouchZone ASP------------------------
4400:   InitTouchZone()
        TraceMessage("InitHW 1034", False, False)


        '--------Initialize TouchArea ASP------------------------
4410:   InitTouchArea()

        TraceMessage("InitHW 1035", False, False)

        ' bTimer1Busy was raised at the start and is released only after every step has run.
        GlobalData.bTimer1Busy = False
        RTData.rtbInitializationActive = False
4420:   Return ""

    Catch ex As Exception

4450:   TraceMessage("InitHW 409", False, False)
        ' Both busy flags raised at the start are also cleared on this path, so a failed start
        ' does not leave initialization or Timer1 marked busy. Erl() reports the last numeric line
        ' label reached before the error, and unlabeled lines report the label before them. The
        ' labels are therefore what locate a failure in the returned text.
        RTData.rtbInitializationActive = False
4460:   Dim s As String = "Line " & CStr(Erl()) & " " & ex.Message
4470:   hsWritelogEx("dalraTo", " InitHW:", ex.Message)
        GlobalData.bTimer1Busy = False
4480:
4490:
4500:

4510:   Return "dalraTo InitHW Error " & s
    End Try
    End Function

End Module
