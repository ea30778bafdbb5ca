' Holds the program-wide state and named constants for other code to read and write directly: xAP
' identity and messaging settings, file paths, email and web page settings, weather and sensor
' lookups, Rain8, EtherRain, UPB and X-10 device arrays, and the database connections. Because it
' is a Visual Basic Module, every member is implicitly Shared and reachable unqualified from
' anywhere in the project, so there is one copy per process and any caller can change it. It has
' no methods and so enforces no order of initialisation. Fields without an initializer start as
' Nothing, False or zero. Only the queues, fixed-size arrays and literal tables near the end exist
' as soon as the module is first touched.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite
Module GlobalData

    Public sXapSource As String
    Public sXapTarget As String
    Public sXapUID As String
    Public sXapClass As String
    Public sHead1 As String
    Public gXapAttempted As Boolean
    Public gXAPReady As Boolean
    Public gBroadcastAddress As String
    Public gInterfaceAddress As String
    Public gXapUID As String

    Public gHomeseerPath As String
    Public gIniPath As String
    Public gPrimaryPath As String
    ''' <summary>
    ''' Typed as the abstract TextWriter, so any writer subclass can be assigned here; it is Nothing
    ''' until then, and a buffered writer needs Flush or Close before its text reaches the file.
    ''' </summary>
    Public tsoWritelogFile As IO.TextWriter
    ''' <summary>
    ''' A 64-bit counter: even at one increment per second it would run far longer than any program
    ''' lifetime before it could overflow.
    ''' </summary>
    Public gHeartbeatCount As Long

    'The following are set up as permanent strings 
    Public Const q As String = Chr(34)
    Public gXapMode As Boolean
    ''' <summary>
    ''' Typed as Object, so calls through it are late-bound and resolved at run time; a wrong member
    ''' name or argument shows up as a runtime exception rather than a compile error.
    ''' </summary>
    Public oHS As Object
    Public gXAPEcho As Boolean
    Public gXAPLoaded As Boolean
    Public gXAPStartupMessage As String

    '200 ms XAP Sends by use of last BSC Collection
    Public gBSCCollection As Queue(Of xapQueuedMessage)
    Public gXapUsingWeatherXML As Boolean
    Public Const BSC_SEND_INTERVAL As Short = 200
    ' Shown in a password field in place of a stored password; posted back unchanged, it keeps it.
    Public Const KEPT_PASSWORD As String = "********"

    ''' <summary>
    ''' The public constants for the project
    ''' </summary>
    Public Const IFACE_NAME As String = "dalraTo"
    ''' <summary>
    ''' IFACE_NAME and PLUGIN_NAME carry the same text, so either can serve where the plug-in name
    ''' is compared; editing one without the other makes them diverge.
    ''' </summary>
    Public Const PLUGIN_NAME As String = "dalraTo"
    Public Const PLUGIN_DEBUG As String = "dalraTo Debug"
    Public Const PLUGIN_PROJECT As String = "VB\dalraTo"

    ''' <summary>
    ''' The primary and secondary UIDs each exist in two textual forms, V13 and V12, and within each
    ''' form the two differ only in the 0008 versus 0009 group, so a changed identifier has to be
    ''' edited in all four constants together.
    ''' </summary>
    Public Const PLUGIN_XAP_UID_V13 As String = "FF.0008:0000"
    Public Const PLUGIN_XAP_SECONDARY_UID_V13 As String = "FF.0009:0000"

    Public Const PLUGIN_XAP_UID_V12 As String = "FF000800"
    Public Const PLUGIN_XAP_SECONDARY_UID_V12 As String = "FF000900"

    Public Const PLUGIN_XAP_SOURCE As String = "branelor.dalraTo"
    Public Const XAP_GROUP As String = "Xap"
    Public Const DALRATO_INI_LICENSE_FILE As String = "dalraTo_License.ini"


    Public Const XAP_INI_MASTER_FILE As String = "branelorXap.ini"
    Public Const XAP_INI_MASTER_GROUP As String = "Interface"

    Public Const XAP_ROLE_MONITOR As String = "xapmcsMonitorRole.exe"
    '************************************************************************************************************************************
    '     Program Role Settings for explorer and branelorMonitor
    '************************************************************************************************************************************

    Public Const MONITOR_PC As Short = 0
    Public Const MONITOR_RESTART As Short = 1
    Public Const MONITOR_HALT As Short = 2


    Public Const rMoisture As Short = 0

    Public Const rMinutesCum As Short = 1

    'Device Collection Structure
    Public Const dcLOCATION As Short = 0
    ''' <summary>
    ''' With dcLOCATION the six dc indexes run 0 to 5, so an array holding every field of a device
    ''' record needs an upper bound of 5, with dcSTRING as the last slot.
    ''' </summary>
    Public Const dcNAME As Short = 1
    Public Const dcSTATUS As Short = 2
    Public Const dcVALUE As Short = 3
    Public Const dcDATE As Short = 4
    Public Const dcSTRING As Short = 5
    Public gSprinklerLinks As String

    Public Const WATER_TABLE As String = "tblWater"
    Public Const WATER_VIEW As String = "qryWater"
    Public Const FERT_TABLE As String = "tblFertigation"
    ''' <summary>
    ''' A Const despite its g prefix, so unlike the g-prefixed variables around it, it cannot be
    ''' reassigned at run time.
    ''' </summary>
    Public Const gSprinklerTable As String = "tblSprinklers"
    Public Const STATE_TABLE As String = "tblState"

    Public Const PIXEL_HEIGHT As Short = 20
    ''' <summary>
    ''' Named values for a Boolean argument, True meaning the database and False the cache; because
    ''' they are plain True and False, a bare literal passed in their place compiles just as well.
    ''' </summary>
    Public Const READ_DATABASE As Boolean = True
    Public Const READ_CACHE As Boolean = False

    ' *******************************************************************************************
    '
    '               M i c r o c o n t r o l l e r   S o f t w a r e
    '
    '                             G l o b a l   D a t a
    '
    '********************************************************************************************

    'Ethernet Equipment settings

    Public Const ETHER_FOUND As Short = 2
    ''' <summary>
    ''' The Ethernet detection states run from 0 unknown up to 2 found, so a freshly zeroed Short
    ''' reads as unknown rather than as not found.
    ''' </summary>
    Public Const ETHER_NOT_FOUND As Short = 1
    Public Const ETHER_UNKNOWNN As Short = 0

    Public Const UPB_ACTION_OFF As Short = 0
    Public Const UPB_ACTION_ON As Short = 1

    ''' <summary>
    ''' The accept choices start at 0, so a Short that was never set defaults to ACCEPT_SAVE.
    ''' </summary>
    Public Const ACCEPT_SAVE As Short = 0
    Public Const ACCEPT_IGNORE As Short = 1
    Public Const ACCEPT_RESTART As Short = 2
    'Sprinkler System
    Public gLicensedVersion As Short
    'General Program Settings
    Public bInitBusy As Boolean
    Public gPeriodicTimerCyclePending As Boolean
    Public gAccessLevel As Integer
    Public gHeartBeat As String
    Public gMyProcessID As Integer
    'branelorMonitor
    Public gDalraToIDFile As String
    ''' <summary>
    ''' Declared without bounds, these zone arrays are Nothing until ReDim gives them a size;
    ''' indexing one before then throws NullReferenceException, and a ReDim without Preserve clears
    ''' any values already held.
    ''' </summary>
    Public nZoneMoistureRate() As Single
    Public dZoneAutoTime() As Date
    Public bZoneStartupWateredToday() As Boolean
    Public gFutureET As Single
    Public gFutureRain As Single

    Public rtbExpertModeDefault As String

    Public SprinklerFields() As String
    Public gDemo As Boolean
    Public bActImmediatelyOnAlias As Boolean
    Public gUseFlash As Boolean
    Public bCompleteAtSunrise As Boolean

    Public bMeasurementSensorSourceIsString As Boolean
    ''' <summary>
    ''' These dictionaries are not created here, so each is Nothing until a New instance is
    ''' assigned. Once created, keys are unique: Add with an existing key throws ArgumentException,
    ''' while assigning through the indexer replaces the value.
    ''' </summary>
    Public PictureDictionary As Dictionary(Of String, PictureInfo)
    Public ReversertoAliasDictionary As Dictionary(Of String, String)


    Public sHomeseerIP As String

    Public gEnableVoice As Boolean
    Public gShutdown As Boolean

    Public gInternallyCommandedDevice As String
    Public gInternallyCommandedStatus As Short

    Public gWaterSQL As String
    Public gFertSQL As String

    Public gFlowNotified As Boolean
    Public gCurrentIconDC As String
    Public gForecastIconDC As String
    Public gForecastMaxDC As String
    Public gForecastMinDC As String

    Public gLogRain8Net As Boolean
    Public gMaster As Boolean
    Public gSecondaryCount As Integer
    Public gPrimaryCount As Integer

    'Send Email
    Public gEmailAddress As String
    ''' <summary>
    ''' The SMTP port is kept as text, so it must be parsed to a number before use with a numeric
    ''' port API, and a non-numeric value fails at that point rather than here.
    ''' </summary>
    Public gSMTPPort As String

    Public gSMTPServer As String
    Public gAuthRequired As Boolean
    Public gSSLRequired As Boolean
    Public gPopLogin As Boolean

    Public gUserName As String
    Public gPassword As String
    Public gLoginUserName As String
    Public gLoginPassword As String
    Public gPopServer As String

    'Status Page
    Public gStatusRefresh As String

    'Calendar Page
    Public gCalendarDays As Short
    Public gCalendarScroll As String

    Public gLastErrorNumber As String

    'Used to pass to homeseer and other places (mutually exclusive of device type on web server page)
    Public sHumidityField As String
    Public sRainField As String
    Public sWindField As String
    Public sETField As String
    Public sCurrentIconField As String
    Public sForecastIconField As String
    Public sForecastMaxField As String
    Public sForecastMinField As String
    Public sForecastRainField As String

    Public gTestMonitor As Short

    Public gTableWidth As String

    Public gHSDelimiter As String

    Public gSetupSync As Sync
    Public gTimeSecondsFormat As String
    Public gTimeFormat As String
    Public gSpeechLoaded As Boolean

    Public gViewSelected As Boolean

    '****************************************************************
    'Sensor Collections
    '****************************************************************
    Public InternalSensorCollection As Dictionary(Of String, Sensor)
    ''' <summary>
    ''' Unlike InternalSensorCollection, which maps a key to one Sensor, these six map each key to a
    ''' List(Of Sensor), so one key can carry several sensors; the list for a new key has to be
    ''' created before the first sensor is added to it.
    ''' </summary>
    Public HSMeterCollection As Dictionary(Of String, List(Of Sensor))
    Public HSSwitchCollection As Dictionary(Of String, List(Of Sensor))
    Public UPBMeterCollection As Dictionary(Of String, List(Of Sensor))
    Public UPBSwitchCollection As Dictionary(Of String, List(Of Sensor))
    Public NetMeterCollection As Dictionary(Of String, List(Of Sensor))
    Public NetSwitchCollection As Dictionary(Of String, List(Of Sensor))

    Public iLastRainDay As Short
    Public gAWSTime As Short
    Public gCalendarDetail As Short

    Public arrWeatherSource() As String
    Public arrWeatherSensorKey() As String
    Public arrWeatherSensorName() As String
    Public arrCSVColumn() As String
    Public WeatherSensorObjectCollection As Dictionary(Of String, Sensor)
    Public arrWeatherSensorType() As Short
    Public Rain8InUseDictionary As Dictionary(Of String, String)
    Public iForecastIconIndex As Short
    Public SensorDatabaseGroup As String
    Public Debugtso As IO.TextWriter
    Public HS2 As Boolean
    Public gLastWeather As Date

    Public gLastForecast As Date

    Public gDefaultPrimaryPath As String
    Public gMaxTextBoxSize As String
    Public gForecastTimeout As Short
    Public gWeatherTimeout As Short
    Public gRain8X102ConfigUsed As Short
    Public gSplashShowing As Boolean
    Public gMonitorAction As String
    Public gRain8NetUnitsDefault As String
    Public gEtherRainUnitsDefault As String
    Public iPriorAbsoluteHour As Short


    Public gCalendarMode As Short
    Public bDatabaseReady As Boolean
    Public bHeaderHelp As Boolean
    Public gHS2Page As Boolean

    Public gRoleTime As Date

    Public gIEBusy As Boolean
    Public gUserSensorName() As String
    Public gCSVPath As String
    Public gUseCSVLastRecord As Boolean
    Public gUseCSVFixedColumn As Boolean
    Public gCSVDelimiter As String
    Public gXapVoice As Boolean
    Public gRedundancyTimeout As Short
    Public gXapDatabase As Boolean
    Public gXapStartHub As Boolean
    Public gNotifyMessage As Boolean
    Public gClearNotifyMessage As Boolean

    Public gEmailSent As String

    Public gLogStatus As Boolean
    Public gKeyChanged As Boolean

    'what is the expected separator in the control file passed by user
    Public decimalCharacter As String

    Public sSeasonalAverageAction As String

    '************************************************************************************************************************************
    '     Page Control Enumeration
    '************************************************************************************************************************************


    Public Const RAIN8_PAGE As Short = 0
    Public Const WIRING_PAGE As Short = 1
    Public Const AREA_PAGE As Short = 2
    Public Const ZONE_PAGE As Short = 3
    Public Const MASTER_PAGE As Short = 4
    Public Const REMOTE_PAGE As Short = 5
    Public Const OTHER_PAGE As Short = 6
    Public Const STATUS_PAGE As Short = 7
    Public Const CONTROL_PAGE As Short = 8
    ''' <summary>
    ''' LAST_PAGE equals CONTROL_PAGE rather than naming a page of its own, so a loop from
    ''' RAIN8_PAGE to LAST_PAGE visits nine pages, 0 through 8; a page added after CONTROL_PAGE
    ''' means raising this value too.
    ''' </summary>
    Public Const LAST_PAGE As Short = 8

    Public dNotificationTime As Date

    Public gUseWSH As Boolean

    'Sprinkler Input Source - what is the source of external measurement values
    Public Const INPUT_CONTROL_NONE As Short = 0
    Public Const INPUT_CONTROL_XAP As Short = 1
    Public Const INPUT_CONTROL_HS As Short = 2
    Public Const INPUT_CONTROL_UPB As Short = 3
    Public Const INPUT_CONTROL_NET As Short = 4
    Public Const INPUT_CONTROL_GROWTH As Short = 5
    Public Const INPUT_CONTROL_CSV As Short = 6

    ''' <summary>
    ''' Equals the highest source code, INPUT_CONTROL_CSV, so an array dimensioned with it holds
    ''' seven entries, 0 to 6; a new source constant needs this raised to match.
    ''' </summary>
    Public Const INPUT_CONTROL_UBOUND As Short = 6

    'Water Use Interval
    Public Const WATER_USE_NONE As Short = 0
    Public Const WATER_USE_DAY As Short = 1
    Public Const WATER_USE_WEEK As Short = 2
    Public Const WATER_USE_MONTH As Short = 3
    Public Const WATER_USE_HOUR24 As Short = 4
    Public Const WATER_USE_DAY7 As Short = 5
    Public Const WATER_USE_DAY30 As Short = 6

    ''' <summary>
    ''' Tracks WATER_USE_DAY30 in the same way: an array bounded by it has seven slots, 0 to 6, one
    ''' per interval constant above.
    ''' </summary>
    Public Const WATER_USE_UBOUND As Short = 6

    Public arrInputSource() As String
    Public arrInputSourceLabel() As String
    Public arrWaterUseInterval() As String

    'CM11A Hardware state machine

    Public CM11ACollection As Queue
    Public CM11AStatusResponseCollection As X10Dictionary

    Public Const LONG_DURATION As Short = 9999
    ''' <summary>
    ''' Being constants, these switches are fixed when the code is built; changing one takes a
    ''' rebuild, not a setting.
    ''' </summary>
    Public Const HOMESEER_TESTING As Boolean = False
    Public Const VERIFY_DEVICES As Boolean = True

    Public Const IE_FLAGS As Integer = 14

    Public Const TempTable As String = "tblTemperatureForecast"
    Public Const TemperatureIniFile As String = "branelorTemperature.ini"
    Public Const ForecastIniFile As String = "branelorForecast.ini"
    Public Const SprinklerStateGroup As String = "Sprinkler State"
    Public Const ForecastGroup As String = "Forecast"
    Public Const ControlSystemGroup As String = "Control Systems"
    Public Const SprinklerStatusGroup As String = "Sprinkler Status"
    Public Const STATE_GROUP As String = "Sprinklers"
    Public Const INTERVIEW_GROUP As String = "Interview"
    Public Const SprinklerDevicesGroup As String = "Devices"
    Public Const gTemperatureTable As String = "Sensors"
    Public Const DateField As String = "SampleDate"
    Public Const BACKUP_WEATHER_GROUP As String = "Backup Weather"
    Public Const AWS_GROUP As String = "AWS"
    Public Const WU_GROUP As String = "WU"
    Public Const NWS_GROUP As String = "WEATHERNWS"
    Public Const HIDE_GROUP As String = "HIDE"
    Public Const CALENDAR_GROUP As String = "CALENDAR"
    Public Const HSDEVICES_GROUP As String = "HS3DEVICES"

    ''' <summary>
    ''' Each pair names the two values of a Boolean argument, False for on/off and True for level
    ''' control, True for handheld and False for desktop.
    ''' </summary>
    Public Const ON_OFF_CONTROL As Boolean = False
    Public Const LEVEL_CONTROL As Boolean = True
    Public Const HANDHELD As Boolean = True
    Public Const DESKTOP As Boolean = False

    Public gTwipsPerPixel As Single

    Public gX10Enabled As Boolean
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean

    Public callback As Object
    Public gPictureMismatchReported As Boolean

    Public gParentPath As String

    Public gInitComplete As Boolean
    Public hs As branelorHomeseer

    Public gSettingsFile As String
    Public gWebSettingsFile As String


    ' declare the static variable for hspi object
    Public oMe As HSPI

    Public Const MAX_IO_CODES As Short = 16

    ''' <summary>
    ''' MAX_DEVICE_CODES matches kLastDeviceCode further down at 64, so the last HomeSeer code sits
    ''' at the top of this range.
    ''' </summary>
    Public Const MAX_DEVICE_CODES As Short = 64
    Public Const MAX_HOUSE_CODES As Short = 28

    ''' <summary>
    ''' The UI control kinds start at 1, so a zeroed Short matches none of them.
    ''' </summary>
    Public Const UI_DROP_LIST As Short = 1
    Public Const UI_TEXT_BOX As Short = 2
    Public Const UI_CHECK_BOX As Short = 3
    Public Const UI_BUTTON As Short = 4
    Public Const UI_LABEL As Short = 5

    Public Const IOTYPE_INPUT As Short = 0
    Public Const IOTYPE_OUTPUT As Short = 1
    Public Const IOTYPE_ANALOG_INPUT As Short = 2
    Public Const IOTYPE_VARIABLE As Short = 3
    Public Const IOTYPE_CONTROL As Short = 4

    ''' <summary>
    ''' The numbers are not in run order: RUNNING is 1 and WAITING is 2. A test such as greater than
    ''' STOPPED catches both, while greater than RUNNING catches only WAITING, so compare against
    ''' the named values.
    ''' </summary>
    Public Const CHANNEL_STOPPED As Short = 0
    Public Const CHANNEL_WAITING As Short = 2
    Public Const CHANNEL_RUNNING As Short = 1

    Public Const CALENDAR_STATUS As Short = 0
    Public Const CALENDAR_WATER As Short = 1
    Public Const CALENDAR_MINUTES As Short = 2
    Public Const CALENDAR_FERT As Short = 3
    Public Const CALENDAR_SOIL As Short = 4

    '********************************************************************************************
    '
    '               M i c r o c o n t r o l l e r   S o f t w a r e
    '
    '                 	C o m m o n   D a t a 	
    '
    '*********************************************************************************************

    'Return Codes
    Public Const ERR_NONE As Short = 0
    Public Const Err_Send As Short = 1
    Public Const ERR_INIT As Short = 2
    'File opening modes
    Public Const ForAppending As Short = 8
    Public Const ForReading As Short = 1

    'Climate Condition  Indexes
    '
    '   Index to Arrays
    '
    Public Const fWindSpeed As Short = 0
    Public Const fHumidity As Short = 1
    Public Const BarometricPressure As Short = 2
    Public Const UVIndex As Short = 3
    Public Const fVisibility As Short = 4
    Public Const fRealFeel As Short = 5
    Public Const fCurrentTemperature As Short = 6
    ''' <summary>
    ''' The five forecast maxima and minima are consecutive, so day n from 1 to 5 is fForecastMax1 +
    ''' n - 1 or fForecastMin1 + n - 1; day 3 gives 9 and 14. An array covering every climate index
    ''' needs an upper bound of 16.
    ''' </summary>
    Public Const fForecastMax1 As Short = 7
    Public Const fForecastMax2 As Short = 8
    Public Const fForecastMax3 As Short = 9
    Public Const fForecastMax4 As Short = 10
    Public Const fForecastMax5 As Short = 11
    Public Const fForecastMin1 As Short = 12
    Public Const fForecastMin2 As Short = 13
    Public Const fForecastMin3 As Short = 14
    Public Const fForecastMin4 As Short = 15
    Public Const fForecastMin5 As Short = 16
    'XML Database Commands

    Public Const AddField As Short = 1
    ''' <summary>
    ''' AddField, just above, shares the value 1 with iWindType but belongs to a separate set. The
    ''' sensor types run without gaps from 0 to 16.
    ''' </summary>
    Public Const iTemperatureType As Short = 0
    Public Const iWindType As Short = 1
    Public Const iHumidityType As Short = 2
    Public Const iBarometerType As Short = 3
    Public Const iRainType As Short = 4
    Public Const iDiscreteType As Short = 5
    Public Const iDistanceType As Short = 6
    Public Const iIndexType As Short = 7
    Public Const iUser0Type As Short = 8
    Public Const iUser1Type As Short = 9
    Public Const iUser2Type As Short = 10
    Public Const iUser3Type As Short = 11
    Public Const iThermocronType As Short = 12
    Public Const iVoltageType As Short = 13
    Public Const iThermostatType As Short = 14
    Public Const iMoistureType As Short = 15
    Public Const iMinutesType As Short = 16
    ''' <summary>
    ''' One past the last type, so it equals the number of types, 17, and can bound a loop 0 To
    ''' iNextDeviceType - 1 or size an array of every type.
    ''' </summary>
    Public Const iNextDeviceType As Short = 17


    ' Standard HomeSeer Codes

    Public Const kTemperature As Short = 1
    ''' <summary>
    ''' Each base code and its count mark a block: temperatures take codes 1 to 31 (1 + 31 - 1), so
    ''' kLightening starts right after at 32. Likewise, humidity at 41 with count 9 covers 41 to 49
    ''' before kHighWind at 50, and relays at 51 with count 8 cover 51 to 58 before kRelayTimer at
    ''' 59.
    ''' </summary>
    Public Const kTemperatureCount As Short = 31
    Public Const kLightening As Short = 32
    Public Const kWindDirection As Short = 33
    Public Const kWindSpeed As Short = 34
    Public Const kWindGust As Short = 35
    Public Const kRainToday As Short = 36
    Public Const kHumidity As Short = 41
    Public Const kHumidityCount As Short = 9
    Public Const kBarometer As Short = 37
    Public Const kRainRate As Short = 38
    Public Const kBarometerRate As Short = 39
    Public Const kHumidityRate As Short = 40
    Public Const kHighWind As Short = 50
    Public Const kRelay As Short = 51
    Public Const kRelayCount As Short = 8
    Public Const kRelayTimer As Short = 59
    Public Const kErrorRate As Short = 60
    Public Const kDS9097Error As Short = 61
    Public Const kTemp05Error As Short = 62
    Public Const kSensorError As Short = 63
    Public Const kLastDeviceCode As Short = 64

    ''' <summary>
    ''' A second numbering follows: switches take 1 to 36, then misc and voltage both start at 37
    ''' with nine codes each (37 to 45), before kSprinkler at 46 and kForecast at 47. These values
    ''' overlap the codes above, where 37 is also kBarometer, so which set applies has to come from
    ''' context.
    ''' </summary>
    Public Const kSwitch As Short = 1
    Public Const kSwitchCount As Short = 36

    Public Const kMisc As Short = 37
    Public Const kVoltage As Short = 37
    Public Const kSprinkler As Short = 46
    Public Const kSprinklerCount As Short = 1
    Public Const kForecast As Short = 47
    Public Const kMiscCount As Short = 9
    Public Const kVoltageCount As Short = 9

    'Sprinkler Climate Conditions

    Public Const ZoneTemperatureSensors As Short = 6
    Public Const ZoneDamperDevices As Short = 4
    Public Const ZoneHumiditySensors As Short = 3
    Public Const ZoneOccupancySensors As Short = 3
    Public Const ZoneAuxillaryDevices As Short = 2
    Public Const Zones As Short = 1

    Public Const NewField As Integer = -2147217900

    Public Const WIND_TABLE As String = "Wind"
    Public Const LOG_TABLE As String = "Log"

    Public SensorFunctionType As Object()


    '****************************************************************
    'Globals
    '****************************************************************

    Public gHS2Headers As Boolean
    Public gPictureLabel As Boolean

    Public gZoneLabel As Boolean
    Public gLogActionToHS As Boolean

    Public gTemperatureDatabase As String

    Public tsoTrace As tsoNet
    Public tsoEcho As tsoNet
    Public Degree As String
    Public excludeHeaderAndFooter As Boolean

    Public TemperatureHouse As String

    '*****************************************************************************
    '          SQL Database Variables
    '*****************************************************************************


    Public Server As String
    Public Database_Renamed As String
    Public DBProvider As String
    Public gSQLSampleDate As String

    Public UseSQL As Boolean
    Public UseMySQL As Boolean
    Public UseSQLite As Boolean
    Public gSQL As Short

    Public SQLSource As String
    Public SQLUsername As String
    Public SQLPassword As String

    ''' <summary>
    ''' Variables rather than constants, so these are Nothing until assigned; q near the top is the
    ''' compile-time double-quote constant.
    ''' </summary>
    Public Pound As String
    Public Quote As String
    Public Slash As String

    Public DeviceTypeEquivalent As Object

    Public AllowLocalHostForTouchscreen As Boolean

    Public styleSheet As String
    Public bca As String
    Public LocalTemperatureField As String


    ''' <summary>
    ''' Short counters top out at 32767; with the Visual Basic default of integer overflow checks
    ''' on, incrementing past that throws OverflowException.
    ''' </summary>
    Public Client As Short
    Public pendingRequests As Short
    Public maxPendingRequests As Short

    Public iconSize As String
    Public iconPixels As String


    Public GUIColor As String
    Public gBrowserHeight As String
    Public gBrowserWidth As String
    Public gBrowserX As String
    Public gBrowserY As String
    Public gmcsLogoURL As String
    Public gOnLoad As String

    Public oW800hs As W800hs


    Public sHomeseerPort As String
    Public bStartupInit As Boolean
    Public bTimer1Busy As Boolean

    '******************************************************************************
    ' Website constants
    '******************************************************************************

    Public gInhibitReasonText() As String
    Public gLastReadTime As String
    Public gParent As String
    Public gGuest As Boolean
    Public gSiteName As String
    Public gAreaHeader As String
    Public gTouchLeftURL As String
    Public gTouchRightURL As String
    Public gKioskRightURL As String

    'Annual Budget management
    Public gAnnualModulo As Short
    Public gDisplayVersion As String

    Public gTestValve As Short
    Public gTestCycles As Integer

    Public gSSLPort As String
    Public gHostIP As String
#Region "Database Setup"
    Public iOpenCount As Short
    'Database access objects
    Public objConn As OleDbConnection
    Public MySQLConn As MySqlConnection
    Public SQLConn As SqlClient.SqlConnection
    Public SQLiteConn As SqliteConnection
    'Connection State
    Public Const adStateClosed As Short = 0
    ''' <summary>
    ''' Apart from closed at 0, the states are single bits 1, 2, 4 and 8, so a state is tested with
    ''' And, as in (state And adStateOpen) &lt;&gt; 0, and more than one flag can be present at
    ''' once.
    ''' </summary>
    Public Const adStateConnecting As Short = 2
    Public Const adStateExecuting As Short = 4
    Public Const adStateFetching As Short = 8
    Public Const adStateOpen As Short = 1

    'Cursor Location
    Public Const adOpenDynamic As Short = 2

    'Lock Type
    Public Const adLockOptimistic As Short = 3

    'Command Type
    Public Const adCmdTable As Short = 2
    Public Const adCmdText As Short = 1

    'Data Types (maybe not all just the ones we are using
    Public Const adInteger As Short = 3
    Public Const adDate As Short = 7
    Public Const adLongVarWChar As Short = 203
    Public Const adVarWChar As Short = 202

    'Column Types
    Public Const adKeyPrimary As Short = 1
    Public Const adColNullable As Short = 2
    Public Const adBoolean As Short = 11

    'Connection Properties
    Public Const adUseClient As Short = 3
    Public Const adUseServer As Short = 2
    
    'Recordset properties
    Public Const adEditNone As Short = 0
    Public Const FILL_UNDERSCORE As String = "_______________"
    
    Public Const DEVICE_TABLE As String = "tblDevice"
    '
    ' X-10 Monitor PC Status Values
    '
    Public Const ERROR_MODULE_ADDRESS_RANGE As Short = 1
    Public Const ERROR_TIMER_RANGE As Short = 2
    Public Const ERROR_READ_EPROM_TIMEOUT As Short = 3
    Public Const ERROR_EPROM_ACK_WRITE_FAIL As Short = 4
    Public Const ERROR_TIMEOUT_ON_ACK As Short = 5

#End Region
    Public gPopupIndex As Short

    '
    ' Help database
    '
    Public HelpDictionary As Dictionary(Of String, String)
    Public bTouchScreen As Boolean

    Public InterviewDictionary As Dictionary(Of String, String)
    Public iInterviewStep As Short
    Public gInterviewComplete As Boolean

    ''' <summary>
    ''' The interview step numbers that follow are sparse, rising from 3 to 50 with gaps (16, 18 and
    ''' 22 have no name, among others), so adding one to a step can land on a value no constant
    ''' names.
    ''' </summary>
    Public Const HardwareModulesSelected As Short = 3

    Public Const WiringCount As Short = 8

    '22222222222222222222222222222222
    '     Zones Assigned to Areas

    Public Const ZonesAssignedToAreas As Short = 10

    '22222222222222222222222222222222
    '     Program Durations during 
    '     Intervene
    Public Const TimesAssignedToZones As Short = 11
    '
    '222222222222222222222222222222222222222222222222222222222222222222222
    '
    'Controls System Setup
    '
    Public Const ControlStrategySetup As Short = 12

    Public Const SequenceSetup As Short = 13

    Public Const DelaySetup As Short = 14

    Public Const TimeOfDaySchedulingSetup As Short = 15

    Public Const CalendarSchedulingSetup As Short = 17

    Public Const AreaDailyLimitsSetup As Short = 19

    Public Const WaterSetup As Short = 20

    Public Const FertigationSetup As Short = 21

    Public Const RestrictionsSetup As Short = 23

    Public Const LocalWeatherSourceSetup As Short = 26

    Public Const SensorUnits As Short = 29

    Public Const CropSelected As Short = 33

    Public Const FlowRateSetup As Short = 34

    Public Const WaterUseSetup As Short = 35
    '
    '2222222222222222222222222222222222222222222222222222222222222222222222
    '
    '   Backup Setup
    '
    Public Const BackupSetup As Short = 46

    ''' <summary>
    ''' The highest value in this set, so a step compared with it using less-than counts every named
    ''' step before it as unfinished.
    ''' </summary>
    Public Const InterviewCompleted As Short = 50
    Public Const FOR_INTERVIEW As Boolean = True

    Public nWeatherHawkMidnightRain As Single
    Public nCSVMidnightRain As Single

    ''' <summary>
    ''' Keyed by Short, so an Integer column number has to be converted before lookup, and a value
    ''' above 32767 overflows in that conversion.
    ''' </summary>
    Public gCSVColumnDictionary As Dictionary(Of Short, String)

    Public gRain8StatusInterval As Integer
    Public gEtherStatusInterval As Integer
    Public gRain8StatusCount As Integer
    Public gEtherStatusCount As Integer
    Public gRain8NewUnitNumber As String
    Public gEtherNewUnitNumber As String
    Public gRain8X10IP As String

    Public Rain8UnitDictionary As Dictionary(Of String, Rain8Device)
    Public Rain8DeviceDictionary As Dictionary(Of String, Rain8Device)

    Public X102Dictionary As Dictionary(Of String, Rain8Device) 'X-10 1-2 stuctures

    Public RegisterURLList As Collections.Generic.IList(Of String)
    Public gSendRain8toHsLog As Boolean 'send to the rain8 to homeseer log
    Public gSendEthertoHsLog As Boolean 'send to the Netio4 to homeseer log

    ' ********************************************************************************************************
    Public gPollingForUnits As Boolean
    Public gAbortPoll As Boolean
    Public gPollingAddress As Short

    'Net rain8 specific variables

    Public Rain8NetXapResponseDictionary As Dictionary(Of String, xAPStatusRequest)
    Public gCommandAcknowledged As Boolean
    Public gPollingIndex As Short
    ''' <summary>
    ''' The S suffix makes each literal a Short, which converts to Byte because every value lies
    ''' within 0 to 255 (&amp;HF0 is 240); NET_MODE and NET_OFF hold the same byte, &amp;H40.
    ''' </summary>
    Public Const NET_MODE As Byte = &H40S 'Set function to @
    Public Const NET_ON As Byte = &H30S 'On function
    Public Const NET_OFF As Byte = &H40S 'Off function
    Public Const NET_STATUS As Byte = &HF0S 'Not used, defined for future compatibility
    Public Const NET_FIND As Byte = &H70S 'Poll function -- udated to match programming guide (used to be 0x20)
    Public Const NET_ALL_OFF As Byte = &H20S 'All off
    Public Const NET_ALL_OFF_DATA As Byte = &H55S 'Data write to 

    ''' <summary>
    ''' Declared without bounds like the zone arrays, so each needs ReDim before use, and ReDim
    ''' Preserve to grow it without losing the entries already stored.
    ''' </summary>
    Public gRain8Port() As String
    Public gEtherPort() As String
    Public gEtherType() As String
    Public gEtherName() As String
    Public gRain8IP() As String
    Public gRain8ResetDevice() As String
    Public gRain8ResetDelay() As String
    Public gEtherIP() As String
    Public gTCPPortNet() As Boolean
    Public gRain8Driver() As Short
    Public gNetiomAddress() As String
    Public gRain8NetDelay() As Integer
    Public gEtherRainDelay() As Integer
    Public gEtherRainOperatingStatus() As String
    Public gEtherRainFound() As Short
    Public gRain8XapAddress() As String
    Public bReopenNetPort() As Boolean

    Public gLastRain8NetSend() As Byte
    Public gLastEtherRainSend() As String


    Public gRain8RFStatusCount As Integer
    Public gRain8X10StatusCount As Integer
    Public gRain8StatusReturnCount As Integer
    Public gLastRain8Send As String
    Public gX10PortOpened As Boolean
    Public gRain8ResetCount As Integer

    Public gLastRain8AnalogSend As Byte

    Public gBoardAddress As Short


    'File Path Globals
    Public gDataPath As String

    ''' <summary>
    ''' Private, unlike every other member here, so only code inside this module can read or set it.
    ''' </summary>
    Private gSendTimerEventTime As Integer

    Public gCrestronPort As String
    Public gCrestronPortOpened As Boolean
    Public gRain8RFPort As String
    Public gRain8X10Port As String
    Public gRain8ProgrammingPort As String
    Public gRain8RFPortOpened As Boolean
    Public gRain8X10PortOpened As Boolean
    Public gRain8X10IPandPort As String
    Public gRain8ProgrammingPortOpened As Boolean
    Public gArrRain8RFStatusCount As Integer
    Public gRain8CharactersExpected As Short 'If we are in the state of requesting a group of characters - how many do we expect
    Public Const COMM_RESULT_OFF As Short = 0
    Public Const COMM_RESULT_ON As Short = 1
    Public Const COMM_RESULT_TIMEOUT As Short = 2
    Public Const COMM_RESULT_FRAMING As Short = 3
    Public Const COMM_RESULT_BREAK As Short = 4
    Public gProgrammingCommand() As Byte
    Public gCharacterBytesSent() As Byte 'What were the characters sent
    Public gProgrammingBuffer As String

    ''' <summary>
    ''' ETHER_CLEAR_FAILURE and ETHER_COMMAND_FAILURE share the value 3, so a stored result of 3
    ''' does not say which of the two occurred; login is 4 and timeout 2.
    ''' </summary>
    Public Const ETHER_LOGIN_FAILURE As Short = 4
    Public Const ETHER_CLEAR_FAILURE As Short = 3
    Public Const ETHER_COMMAND_FAILURE As Short = 3
    Public Const ETHER_TIMEOUT_FAILURE As Short = 2
    Public Const RAIN8_SEND_TIMEOUT As Short = 500
    Public Const ETHER_SEND_TIMEOUT As Short = 500
    Public Const EchoBufferSize As Short = 10000

    Public bReopenUPBPort As Boolean
    Public bReopenRFPort As Boolean
    Public bReopenX10Port As Boolean
    Public bReopenW800Port As Boolean
    Public bReopenCrestronPort As Boolean
    Public gRain8ModuleType As Short
    Public gTimerEnable As Boolean
    Public gRFValve8Pump As Short
    Public gRain8X102Config As Short
    Public gRain8BankOption As Short
    Public gConnectCountX10 As Short
    Public gTCPPortX10 As Boolean
    Public gEPROM_UPBNID As String
    Public gEPROM_UPBInputDID As String
    Public gTimerSeconds As Boolean
    Public gEPROM_UPBSwitchInput As Short
    Public gLastRain8UPBSend As String
    Public gRain8UPBPortOpened As Boolean
    Public gRain8UPBStatusInterval As Integer
    Public gRain8UPBStatusCount As Integer
    Public gRain8UPBNewUnitNumber As String
    Public gRain8UPBPort As String
    Public gUPBPIMInitialized As Boolean
    Public gRain8UPBIP As String
    Public gExpectedUPBResponse As String
    Public gLastUPBValveCommandAcknowledged As Short
    Public gConnectCountUPB As Short
    Public gTCPPortUPB As Boolean

    Public gRain8UPBXapAddress As String
    Public gNetiomAddressUPB As String
    Public gRain8UPBDriver As Short

    'Status Support
    Public gUPBCommBuffer As String
    Public gUPBNetID As Short

    Public gRain8UPBModules As String

    '   File and form access
    Public sPath As String
    Public sConfigPath As String
    Public gSprinklerPath As String                'Homeseer\Web\Sprinklers folder path specified
    Public sVolumeID As String
    Public sComputerName As String

    Public sMAC As String

    Public bRegistered As Boolean
    
    Public LicenseIniFile As String
    
    Public bTrial As Boolean
    Public sTrialButton As String

    Public sLicenseKey As String
    'Used for server authentication
    Public gvol_num As String

    Public Const TRIAL_PERIOD_DAYS As Short = 15


    ''' <summary>
    ''' Same section name as ControlSystemGroup, so values written under either constant to the same
    ''' INI file land in one section.
    ''' </summary>
    Public Const LicensingGroup As String = "Control Systems"

    Public gW800PortOpened As Boolean
    Public gW800IP As String
    Public gW800Port As String

    ''' <summary>
    ''' The AWS indexes run 0 to 22 with no gaps, so an array read through them needs an upper bound
    ''' of at least 22 before AWS_CityState is valid; a shorter array throws
    ''' IndexOutOfRangeException at the higher indexes. The numbered names hold positions that have
    ''' no field name.
    ''' </summary>
    Public Const AWS_TIME As Short = 0
    Public Const AWS_DATE As Short = 1 'Date: 11/29/2010
    Public Const AWS_Temperature As Short = 2
    Public Const AWS_WindAngle As Short = 3
    Public Const AWS_WindSpeed As Short = 4
    Public Const AWS_WindGustAngle As Short = 5
    Public Const AWS_WindGust As Short = 6
    Public Const AWS_RainToday As Short = 7
    Public Const AWS_RainRate As Short = 8
    Public Const AWS_Barometer As Short = 9
    Public Const AWS_Humidity As Short = 10
    Public Const AWS_11 As Short = 11 '0.00,
    Public Const AWS_HighTemp As Short = 12 '5/31/2007,23:58,43.30,87.10,1984
    Public Const AWS_LowTemp As Short = 13 '1/31/1977,07:05,-13.30,20.50,1984
    Public Const AWS_Location As Short = 14
    Public Const AWS_15 As Short = 15
    Public Const AWS_DewPoint As Short = 16 '0.20,6.70,-5.00,26.20,48.10,30.04,999.96,7:06,11/29/2010,12:55,
    Public Const AWS_FeelsLike As Short = 17
    Public Const AWS_MonthRain As Short = 18
    Public Const AWS_19 As Short = 19
    Public Const AWS_20 As Short = 20
    Public Const AWS_21 As Short = 21
    Public Const AWS_CityState As Short = 22

    ''' <summary>
    ''' The WU indexes run 0 to 15, and WU_SoftwareType and WU_Null both use 15, so the last slot is
    ''' reached under either name.
    ''' </summary>
    Public Const WU_time As Short = 0
    Public Const WU_TemperatureF As Short = 1
    Public Const WU_DewpointF As Short = 2
    Public Const WU_PressureIn As Short = 3
    Public Const WU_WindDirection As Short = 4
    Public Const WU_WindDirectionDegrees As Short = 5
    Public Const WU_WindSpeedMPH As Short = 6
    Public Const WU_WindSpeedGustMPH As Short = 7
    Public Const WU_Humidity As Short = 8
    Public Const WU_HourlyPrecipIn As Short = 9
    Public Const WU_Conditions As Short = 10
    Public Const WU_Clouds As Short = 11
    Public Const WU_dailyrainin As Short = 12
    Public Const WU_SolarRadiation As Short = 13
    Public Const WU_UV As Short = 14
    Public Const WU_SoftwareType As Short = 15
    Public Const WU_Null As Short = 15 'placeholder for nulls


    'Need to setup a debounce for update of this value for no more than 5 minutes compared to the last time
    Public glastran As Date

    'Accu Weatehr Current Conditions 

    Public strCodeArea As String
    Public strPartnerID As String
    Public strLicense As String

    Public xmlCurrentTemp As String
    Public xmlForeLowtemp() As String 'ForeLowtemp(0 To 4) As String
    Public xmlForeHightemp() As String 'ForeHightemp(0 To 4) As String

    Public xmlHumidity As String
    Public xmlWindSpeed As String

    Public xmlCurrentRain As String
    Public xmlCurrentIcon As String

    Public xmlForeicond() As String 'Foreicond(0 To 4) As String
    Public xmlForeprcip() As String 'Foreprcip(0 To 4) As String

    Public xmlUVIndex As String
    Public xmlLastUpdateTime As String

    ''' <summary>
    ''' Keeps its keys ordered by the default String comparer, so numeric-looking keys sort as text:
    ''' "10" comes before "9" unless the keys are padded to a common width.
    ''' </summary>
    Public SortedRain8DeviceDictionary As SortedDictionary(Of String, Rain8Device)

    Public gEmptyHarnessDisplayed As Boolean

    'Rain8 to Temp32 Ethernet module recognition

    Public Const NOT_USED As Short = 0
    ''' <summary>
    ''' NOT_USED is 0, so a zeroed setting reads as not used; BOTH and STAND_ALONE are the two
    ''' active choices.
    ''' </summary>
    Public Const BOTH As Short = 1
    Public Const STAND_ALONE As Short = 2
    Public Const TEMP0X_RECEIVE As String = "Temp0x.Receive"
    Public Const ONEWIRE_RECEIVE As String = "OneWire.Receive"
    Public Const RECEIVE_ANALOG As String = "Receive.Analog"

    Public Const RECEIVE_DISCRETE As String = "Receive.Discrete"
    Public Const RECEIVE_ERROR As String = "Receive.Error"
    Public Const RECEIVE_FEEDBACK As String = "Receive.Feedback"

    ''' <summary>
    ''' Bounds here are upper indexes, not counts: gAreaName(7) has eight slots 0 to 7,
    ''' gLastServerIP(1) two, and the two user sensor arrays six each. These arrays exist from
    ''' module start, filled with Nothing or zero.
    ''' </summary>
    Public gAreaName(7) As String
    Public gLastServerIP(1) As String
    Public HS3 As Boolean = False
    Public gUserSensorIndex(5) As Short
    Public gUserSensorLast(5) As Integer

    ''' <summary>
    ''' Zero-based status index, as ReportTypes. The runtime factor is the last hour solar index.
    ''' </summary>
    Public Enum eStatusType As Short
        ''' <summary>
        ''' The value is taken from ReportTypes when the code is built, so it follows any change
        ''' there; because the enum is As Short, that ReportTypes value must fit in Short's range or
        ''' the declaration fails to compile.
        ''' </summary>
        RuntimeFactor = ReportTypes.SolarArchive
    End Enum
    ''' <summary>
    ''' Entry n is 2 to the power n, one bit per position of a byte. gArrMask(3) is 8, so (value And
    ''' gArrMask(3)) &lt;&gt; 0 tests bit 3; for value 10, binary 1010, bits 1 and 3 are set.
    ''' Indexes run 0 to 7, and as a variable its entries can be overwritten.
    ''' </summary>
    Public gArrMask() As Short = {1, 2, 4, 8, 16, 32, 64, 128}

    ''' <summary>
    ''' Public variables rather than constants, each holding its own name as text; any code can
    ''' reassign them, and whatever text is assigned is what later readers get.
    ''' </summary>
    Public TABLEROWEVEN As String = "TABLEROWEVEN"
    Public TABLEROWODD As String = "TABLEROWODD"
    Public TABLEHEADER As String = "TABLEHEADER"

    ''' <summary>
    ''' Each has three slots, 0 to 2.
    ''' </summary>
    Public gTrace(2) As String
    Public sInterviewLevel(2) As String

    ''' <summary>
    ''' Unlike the dictionaries above, these queues are created here with New, so they exist as soon
    ''' as the module is first used. The non-generic Queue returns Object from Dequeue, and Dequeue
    ''' on an empty queue throws InvalidOperationException, so check Count first.
    ''' </summary>
    Public Rain8SendCollection As New Queue
    Public Rain8StatusCollection As New Queue
    Public EtherStatusCollection As New Queue
    ''' <summary>
    ''' With an upper bound of 255 these have 256 slots, one for every Byte value, so any byte-sized
    ''' index fits without a range check.
    ''' </summary>
    Public gRain8Retry(255) As Short
    Public gLastValveCommandAcknowledged(255) As Short
    Public Rain8ProgrammingCollection As New Queue(Of ByteQueue)
    Public gRain8Timeout(7) As String
    ''' <summary>
    ''' A two-dimensional table of 16 rows by 2 columns, indexes 0 to 15 and 0 to 1.
    ''' </summary>
    Public gRain8HcUc(15, 1) As Short

    Public Rain8UPBSendCollection As New Queue(Of CommQueue)
    Public gRain8UPBRetry(255) As Short

    ''' <summary>
    ''' Each has four slots, 0 to 3; xmlLink and xmlLinkTitle share that size, so one index
    ''' addresses both.
    ''' </summary>
    Public rtsPriorWeather(3) As String
    Public xmlLink(3) As String
    Public xmlLinkTitle(3) As String

    ''' <summary>
    ''' A fixed lookup of 45 strings, indexes 0 to 44, built from the literal; an index outside that
    ''' range throws IndexOutOfRangeException, and several positions repeat the same entry. As a
    ''' public array variable, its entries can be changed at run time.
    ''' </summary>
    Public ACCUWEATHER_ICON() As String = {"0", "34", "28", "28", "28", "21", "30", "26", "26", "0", "0", "31", "40", "11", "11", "17", "17", "17", "12", "12", "12", "30", "7", "41", "7", "41", "12", "0", "0", "14", "36", "36", "36", "31", "31", "26", "28", "21", "30", "11", "11", "17", "17", "41", "41"}
End Module
