' Holds the program-wide state and code tables that the rest of the application reads and writes
' directly. These include numeric codes for inhibit reasons, device value kinds, sensors, weather
' and forecast sources, commands and event types, text keys and file names, and per-zone and
' per-area settings and run-time values. Nothing here runs logic: every member is a Public field
' or constant of one Module, so there is a single copy that any caller can change at any time.
' Fixed arrays cover eight areas (indices 0 to 7) and 24 time slots. The per-zone arrays and every
' class-typed field except rtoStationDictionary start as Nothing and must be ReDim'd or assigned
' before first use. Option Strict Off lets code assign wider numbers to the many Short fields
' without casts, so a value such as 40000 fails with an OverflowException at run time rather than
' at compile time, unless the project turns integer overflow checks off.
Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports System.Collections.Generic
Imports System.Timers
Imports System.Threading


''' <summary>
''' As a VB Module, every member is implicitly Shared and can be used by its bare name from any file
''' in the project, so renaming or retyping a field here affects every reader at once.
''' </summary>
Module RTData
    ''' <summary>
    ''' Array bounds in VB are inclusive upper bounds, so this is a 6 by 14 grid (84 cells) indexed
    ''' (0..5, 0..13); the grid exists at load, but every cell is Nothing until written.
    ''' </summary>
    Public rtsWeatherData(5, 13) As String
    ''' <summary>
    ''' Each of these four tables has 24 rows and a single column, so the second index can only be 0
    ''' and (h, 1) throws IndexOutOfRangeException. The Seconds tables are Integer because seconds
    ''' outgrow Short quickly: 600 minutes is 36000 seconds, past the Short limit of 32767.
    ''' </summary>
    Public rtiZoneDuration(23, 0) As Short
    Public rtiZoneDurationSeconds(23, 0) As Integer
    Public rtiZoneDurationMonthSeconds(23, 0) As Integer
    Public rtiZoneDurationMonth(23, 0) As Short
	Public bWinsock As Boolean = False
	''' <summary>
	''' Codes 1 to 99 form one gap-free numbering shared by inhibit reasons, readings, area inputs
	''' and status items, and each number is used once. A new code must take an unused value such as
	''' 100. The Short and Integer declarations below hold the same kind of code and compare equal
	''' by value.
	''' </summary>
	Public Const cForceMax As Short = 1
	Public Const cInhibitDayOfWeek As Short = 2
	Public Const cInhibitBetweenHours As Short = 3
	Public Const cInhibitRainForecastDays As Short = 4
	Public Const cInhibitRainForecastLastDays As Short = 5
	Public Const cInhibitRainToday As Short = 6
	Public Const cInhibitAverageWind As Short = 7
	Public Const cInhibitOddEven As Short = 8
	Public Const cInhibitVirtualDevice As Short = 9
	Public Const cInhibitMinDaysBetweenWater As Short = 10
	''' <summary>
	''' Start-time codes for areas 1 to 8 are consecutive from 11 to 18, so area n maps to
	''' cInhibitStartTimeArea1 + n - 1; area 8 gives 11 + 7 = 18.
	''' </summary>
	Public Const cInhibitStartTimeArea1 As Short = 11
	Public Const cInhibitStartTimeArea2 As Short = 12
	Public Const cInhibitStartTimeArea3 As Short = 13
	Public Const cInhibitStartTimeArea4 As Short = 14
	Public Const cInhibitStartTimeArea5 As Short = 15
	Public Const cInhibitStartTimeArea6 As Short = 16
	Public Const cInhibitStartTimeArea7 As Short = 17
	Public Const cInhibitStartTimeArea8 As Short = 18
	Public Const cSetupDependency As Short = 19
	Public Const cSeasonalShutdown As Short = 20
	Public Const cInhibitTemperature As Short = 21
	Public Const cInhibitTomorrow As Short = 22
	Public Const cCommTestInhibit As Short = 23
	Public Const cInhibitET As Short = 24
	Public Const cInhibitMaxCycles As Short = 25
	Public Const cUserInhibit As Short = 26
	Public Const cInhibitWaterUse As Short = 27
	''' <summary>
	''' These prior-day codes rise as the day count falls, so n prior days maps to 33 - n: 5 days
	''' gives 28 and 3 days gives 30.
	''' </summary>
	Public Const cForecastRain5PriorDay As Short = 28
	Public Const cForecastRain4PriorDay As Short = 29
	Public Const cForecastRain3PriorDay As Short = 30
	Public Const cForecastRain2PriorDay As Short = 31
	Public Const cForecastRain1PriorDay As Short = 32
	''' <summary>
	''' Discrete-input codes are split between two ranges. Areas 1 to 4 use 33 to 36 and areas 5 to
	''' 8 use 96 to 99, so an offset from cArea1DiscreteInput reaches the right code only for the
	''' first four areas; area 5 must use cArea5DiscreteInput.
	''' </summary>
	Public Const cArea1DiscreteInput As Integer = 33
	Public Const cArea2DiscreteInput As Integer = 34
	Public Const cArea3DiscreteInput As Integer = 35
	Public Const cArea4DiscreteInput As Integer = 36
	''' <summary>
	''' Soil-measurement codes for areas 1 to 8 are consecutive, 37 to 44, so cArea1SoilMeasurement
	''' + n - 1 gives the right code for every area n from 1 to 8.
	''' </summary>
	Public Const cArea1SoilMeasurement As Integer = 37
	Public Const cArea2SoilMeasurement As Short = 38
	Public Const cArea3SoilMeasurement As Short = 39
	Public Const cArea4SoilMeasurement As Short = 40
	Public Const cArea5SoilMeasurement As Short = 41
	Public Const cArea6SoilMeasurement As Short = 42
	Public Const cArea7SoilMeasurement As Short = 43
	Public Const cArea8SoilMeasurement As Short = 44
	''' <summary>
	''' Area-active codes follow the same consecutive pattern from 45, so area 8 is 45 + 7 = 52, and
	''' cSprinklersActive sits right after at 53.
	''' </summary>
	Public Const cArea1Active As Short = 45
	Public Const cArea2Active As Short = 46
	Public Const cArea3Active As Short = 47
	Public Const cArea4Active As Short = 48
	Public Const cArea5Active As Short = 49
	Public Const cArea6Active As Short = 50
	Public Const cArea7Active As Short = 51
	Public Const cArea8Active As Short = 52
	Public Const cSprinklersActive As Short = 53
	''' <summary>
	''' Eight water-meter codes run consecutively, so meter n is 53 + n: meter 1 is 54 and meter 8
	''' is 61.
	''' </summary>
	Public Const cWaterMeter1 As Short = 54
	Public Const cWaterMeter2 As Short = 55
	Public Const cWaterMeter3 As Short = 56
	Public Const cWaterMeter4 As Short = 57
	Public Const cWaterMeter5 As Short = 58
	Public Const cWaterMeter6 As Short = 59
	Public Const cWaterMeter7 As Short = 60
	Public Const cWaterMeter8 As Short = 61
	Public Const cWaterTankLevel As Short = 62
    Public Const cAverageWind As Short = 63
	Public Const cDailyRain As Short = 64
	Public Const cEndingZone As Short = 65
	Public Const cStartingZone As Short = 66
	''' <summary>
	''' These sensor codes are a separate numbering from the rtiSENSOR_ indices further down, with
	''' no single offset between them. cWindSensor is 67 while rtiSENSOR_WIND is 3 (difference 64),
	''' but cTempSensor is 69 while rtiSENSOR_TEMPERATURE is 0 (difference 69). Converting between
	''' the two needs an explicit mapping.
	''' </summary>
	Public Const cWindSensor As Short = 67
	Public Const cRainSensor As Short = 68
	Public Const cTempSensor As Short = 69
	Public Const cSolarSensor As Short = 70
	Public Const cHumiditySensor As Short = 71
	Public Const cCurrentIcon As Short = 72
	Public Const cForecastIcon As Short = 73
	Public Const cForecastMax As Short = 74
	Public Const cForecastMin As Short = 75
	Public Const cForecastRain As Short = 76
	Public Const cETSensor As Short = 77
	Public Const cUVSensor As Short = 78
	Public Const cRadiationSensor As Short = 79
	Public Const cSolarIndex As Short = 80
	Public Const cETDayHistory As Short = 81
	Public Const cETDay As Short = 82
	Public Const cET As Short = 83
	Public Const cMinMoisture As Short = 84
	Public Const cFlow As Short = 85
	Public Const cDiscreteInput As Short = 86
	Public Const cLastForecast As Short = 87
	Public Const cLastWeather As Short = 88
	Public Const cMaster As Short = 89
	Public Const cSlave As Short = 90
	Public Const cManualMode As Short = 91
	Public Const cSkipTomorrow As Short = 92
	Public Const cManualStop As Short = 93
	Public Const cAvailableVersion As Short = 94
    Public Const cOverrideDevice As Short = 95
	Public Const cArea5DiscreteInput As Integer = 96
	Public Const cArea6DiscreteInput As Integer = 97
	Public Const cArea7DiscreteInput As Integer = 98
	Public Const cArea8DiscreteInput As Integer = 99
    '
	Public Const jTemperature As Short = 0
	''' <summary>
	''' The j codes number the kinds of device values without gaps, starting from jTemperature at 0
	''' on the line above and continuing up to jGallonRate at 30.
	''' </summary>
	Public Const jWindDirection As Short = 1
	Public Const jWindSpeed As Short = 2
	Public Const jWindGust As Short = 3
	Public Const jRainToday As Short = 4
	Public Const jRainRate As Short = 5
	Public Const jHumidity As Short = 6
	Public Const jHumidityRate As Short = 7
	Public Const jBarometer As Short = 8
	Public Const jBarometerRate As Short = 9
	Public Const jLightning As Short = 10
	Public Const jSwitch As Short = 11
	Public Const jRelay As Short = 12
	Public Const jIndex As Short = 13
	Public Const jDistance As Short = 14
	Public Const jUser0 As Short = 15
	Public Const jUser1 As Short = 16
	Public Const jUser2 As Short = 17
	Public Const jUser3 As Short = 18
	Public Const jThermocron As Short = 19
	Public Const jVoltage As Short = 20
	Public Const jVoltage2 As Short = 21
	Public Const jThermostat As Short = 22
	Public Const jMoisture As Short = 23
	Public Const jMinutes As Short = 24
	Public Const jStatus As Short = 25
	Public Const jRainMonth As Short = 26
	Public Const jDewPoint As Short = 27
	Public Const jText As Short = 28
	Public Const jGallonToday As Short = 29
	Public Const jGallonRate As Short = 30
	''' <summary>
	''' jNextDeviceType is one past the last kind, so it equals the count of kinds 0 to 30 (31) and
	''' is the value the next added kind would take.
	''' </summary>
	Public Const jNextDeviceType As Short = 31
	'
	Public Const NETWORK_GROUP As String = "NETWORK"
	Public Const ZONE_GROUP As String = "ZONES"
	Public Const WIRING_GROUP As String = "WIRING"
	Public Const REMOTE_GROUP As String = "REMOTE"
	Public Const OTHERS_GROUP As String = "Homeseer Devices"
	Public Const DONTS_GROUP As String = "DONTS"
	Public Const AREA_GROUP As String = "AREA"
	Public Const RAIN8_SETUP_GROUP As String = "RAIN8SETUP"
	Public Const XAP_STATUS_GROUP As String = "XAP_STATUS"
    Public Const RAIN8UNITS_GROUP As String = "Rain8Units"
    Public Const STATION_GROUP As String = "Station"
	Public Const SCHEDULE_GROUP As String = "SCHEDULE"
	'
    Public Const dalraToIniFile As String = "dalraTo.ini"
    Public Const dalraToNetworkIniFile As String = "dalraTo_Network.ini"
    Public Const dalraToInterviewIniFile As String = "dalraTo_Interview.ini"
    Public Const dalraToStateIniFile As String = "dalraTo_State.ini"
    Public Const dalraToConfigIniFile As String = "dalraTo_Config.ini"

    '
    Public Const rtiX10_INTERFACE_INTERNAL As Short = 0
    Public Const rtiX10_INTERFACE_XAP As Short = 1
    Public Const rtiX10_INTERFACE_HOMESEER As Short = 2
	'
	Public Const rtiSOURCE_INTERVAL_HOURLY As Short = 0
	Public Const rtiSOURCE_INTERVAL_DAILY As Short = 1
	Public Const rtiSOURCE_INTERVAL_MONTHLY As Short = 2
	Public Const rtiSOURCE_INTERVAL_YEARLY As Short = 3
	Public Const rtiSOURCE_INTERVAL_INCREMENTAL As Short = 4
	'
	Public Const FINISH_NONE As Short = 0
	Public Const FINISH_ZONE As Short = 1
	Public Const FINISH_AREA As Short = 2
	'
	Public Const CONTENT_NONE As Short = 0
	Public Const CONTENT_CC As Short = 1
	Public Const CONTENT_FORECAST As Short = 2
    '
    Public Const RAIN8NET_POLL_NEVER As Short = 0
    Public Const RAIN8NET_POLL_ONCE As Short = 1
    Public Const RAIN8NET_POLL_ALWAYS As Short = 2
    '


    Public Const rtMONITOR_UNDETECTED As Short = 0
	Public Const rtMONITOR_DETECTED As Short = 1
	Public Const rtMONITOR_REPORTED As Short = 2
	'
	Public Const rtiINET_ZIP As Short = 0
	Public Const rtiINET_FORECAST As Short = 1
	Public Const rtiINET_AWS0 As Short = 2
	Public Const rtiINET_AWS1 As Short = 3
	Public Const rtiINET_AWS2 As Short = 4
	Public Const rtiINET_AWS3 As Short = 5
	Public Const rtiINET_EPA As Short = 6
	Public Const rtiINET_LOCAL As Short = 7
	Public Const rtiINET_REGISTRATION As Short = 8
	'
	Public Const rtsWEATHER_SITE_AWS As String = "0"
	Public Const rtsWEATHER_SITE_WU As String = "1"
	Public Const rtsWEATHER_SITE_NONE As String = "2"
	Public Const rtsWEATHER_SITE_AWS_ZIP As String = "3"

	Public Const rtsFORECAST_SITE_NWS As String = "0"
	Public Const rtsFORECAST_SITE_WEATHERXML As String = "1"
	Public Const rtsFORECAST_SITE_ACCUWEATHER As String = "2"
	Public Const rtsFORECAST_SITE_NONE As String = "3"
    ''
    Public Const BASIC_VERSION As Short = 0
    Public Const STANDARD_VERSION As Short = 1
    Public Const PRO_VERSION As Short = 2
    Public Const TRL_VERSION As Short = 3
    ''
    Public Const START_STATE_WAIT_FOR_TIME As Short = 0
    Public Const START_STATE_INHIBIT As Short = 1
    Public Const START_STATE_UNINHIBIT As Short = 2
    ''
    Public Const rtiX10_2_POLL As Short = 0
    Public Const rtiX10_2_ACK As Short = 1
    ''
    Public Const rtiNEXT_DAY_MINUTES As Short = 1500
    Public Const rtiMINUTES_IN_DAY As Short = 1440
    Public Const rtiMAX_HARNESSES As Short = 31
    ''
    Public Const rtiINTERNET_INET As Short = 0
    Public Const rtiINTERNET_API As Short = 1
    Public Const rtiINTERNET_NONE As Short = 2
    Public rtiSensorLast As Short
    ''
    Public Const rtiET_WEATHER As Short = 0
    Public Const rtiET_HISTORY As Short = 1
    Public Const rtiET_LIMITED As Short = 2
    '
    Public Const rtiSEQUENCE_SINGLE As Short = 0
    Public Const rtiSEQUENCE_AREA As Short = 1
    Public Const rtiSEQUENCE_RANDOM As Short = 3
    Public Const rtiNO_BACKUP As Short = 0
    Public Const rtiSTANDBY_BACKUP As Short = 1
    Public Const rtiACTIVE_BACKUP As Short = 2
    Public Const rtiMONITORED_BACKUP As Short = 3
    ''
    Public Const rtiSYRING_DISABLE As Short = 0
    Public Const rtiSYRING_TIME As Short = 1
    Public Const rtiSYRING_ET As Short = 2
    Public Const rtiSYRING_TEMP As Short = 3
    Public Const rtiSYRING_UNSCHEDULED As Short = 0
    Public Const rtiSYRING_SCHEDULED As Short = 1
    Public Const rtiSYRING_FINISHING As Short = 2
    Public Const rtiSYRING_DONE As Short = 3
    ''
    Public Const rtiRAIN8_PORT As Short = 0
    Public Const rtiRAIN8_XAP As Short = 1
    Public Const rtiRAIN8_NETIOM As Short = 2
    Public Const rtiRAIN8_HOMESEER_PLUGIN As Short = 2
    ''
    Public Const rtnSCALING As Single = 100.0
    Public Const rtiSCALING As Integer = 100
    ''
    Public Const rtiRAIN_ALL As Short = 0
    Public Const rtiRAIN_ONLY As Short = 1
    Public Const rtiRAIN_NONE As Short = 2
    ''
    Public Const rtiWEATHER_CURRENT As Short = 0
    Public Const rtiWEATHER_FORECAST As Short = 1
    Public Const rtiWEATHER_XAPWR As Short = 2
    Public Const rtiWEATHER_XAPBSC As Short = 3
    Public Const rtiWEATHER_HOMESEER As Short = 4
    Public Const rtiWEATHER_WEATHERHAWK As Short = 5
    Public Const rtiWEATHER_CSV As Short = 6
    Public Const rtiWEATHER_COMPUTED As Short = 7
    Public Const rtiWEATHER_COMPUTED_RADIATION As Short = 8
    Public Const rtiWEATHER_NONE As Short = 9
    Public Const rtiWEATHER_EPA As Short = 10
    Public Const rtiWEATHER_UBOUND As Short = 10
    Public rtsWeatherSource As String
    Public rtsCurrentWeatherSource As String
    Public rtsLastReadTime As String
    '
    Public Const rtiSENSOR_TEMPERATURE As Short = 0
    Public Const rtiSENSOR_HUMIDITY As Short = 1
    Public Const rtiSENSOR_ET As Short = 2
    Public Const rtiSENSOR_WIND As Short = 3
    Public Const rtiSENSOR_RAIN As Short = 4
    Public Const rtiSENSOR_SOLAR As Short = 5
    Public Const rtiSENSOR_UV As Short = 6
    Public Const rtiSENSOR_RADIATION As Short = 7
    Public Const rtiSENSOR_CURRENT_ICON As Short = 8
    Public Const rtiSENSOR_FORECAST_MAX As Short = 9
    Public Const rtiSENSOR_FORECAST_MIN As Short = 10
    Public Const rtiSENSOR_FORECAST_RAIN As Short = 11
    Public Const rtiSENSOR_FORECAST_ICON As Short = 12
    ''' <summary>
    ''' rtiSENSOR_UBOUND is the last weather-sensor index, so 0 To rtiSENSOR_UBOUND covers the
    ''' thirteen weather sensors and stops before the area indices that follow.
    ''' </summary>
    Public Const rtiSENSOR_UBOUND As Short = 12
    ''' <summary>
    ''' Moisture indices for areas 1 to 8 are 13 to 20 and discrete indices are 21 to 28, so area n
    ''' maps to 12 + n and 20 + n. rtiSENSOR_DISCRETE_UBOUND closes the second run, and
    ''' rtiSENSOR_ZONE_SOIL1 starts right after it at 29.
    ''' </summary>
    Public Const rtiSENSOR_MOISTURE_AREA1 As Integer = 13
    Public Const rtiSENSOR_MOISTURE_AREA2 As Integer = 14
    Public Const rtiSENSOR_MOISTURE_AREA3 As Integer = 15
    Public Const rtiSENSOR_MOISTURE_AREA4 As Integer = 16
    Public Const rtiSENSOR_MOISTURE_AREA5 As Integer = 17
    Public Const rtiSENSOR_MOISTURE_AREA6 As Integer = 18
    Public Const rtiSENSOR_MOISTURE_AREA7 As Integer = 19
    Public Const rtiSENSOR_MOISTURE_AREA8 As Integer = 20
    Public Const rtiSENSOR_DISCRETE_AREA1 As Integer = 21
    Public Const rtiSENSOR_DISCRETE_AREA2 As Integer = 22
    Public Const rtiSENSOR_DISCRETE_AREA3 As Integer = 23
    Public Const rtiSENSOR_DISCRETE_AREA4 As Integer = 24
    Public Const rtiSENSOR_DISCRETE_AREA5 As Integer = 25
    Public Const rtiSENSOR_DISCRETE_AREA6 As Integer = 26
    Public Const rtiSENSOR_DISCRETE_AREA7 As Integer = 27
    Public Const rtiSENSOR_DISCRETE_AREA8 As Integer = 28
    Public Const rtiSENSOR_DISCRETE_UBOUND As Integer = 28
    Public Const rtiSENSOR_ZONE_SOIL1 As Integer = 29
    Public Const PAUSE_WITHOUT_RESET As Boolean = False
    'commands
    Public Const ALL_UNITS_OFF As Short = 0
    Public Const ALL_LIGHTS_ON As Short = 1
    Public Const UON As Short = 2
    Public Const UOFF As Short = 3
    Public Const UDIM As Short = 4
    Public Const UBRIGHT As Short = 5
    Public Const ALL_LIGHTS_OFF As Short = 6
    Public Const EXTENDED_CODE As Short = 7
    Public Const HAIL_REQUEST As Short = 8
    Public Const HAIL_ACK As Short = 9
    Public Const PRESET_DIM_1 As Short = 10
    Public Const PRESET_DIM_2 As Short = 11
    Public Const X_DATA_XFER As Short = 12
    Public Const STATUS_ON As Short = 13
    Public Const STATUS_OFF As Short = 14
    Public Const STATUS_REQUEST As Short = 15
    Public Const DIM_TO_OFF As Short = 16
    Public Const NO_X10 As Short = 17
    Public Const UFAIL As Short = 17
    Public Const X10_ANY As Short = 18
    Public Const VALUE_SET As Short = 19
    'Events constants
    Public Const EV_TYPE_X10 As Short = 1
    Public Const EV_TYPE_LOG As Short = 2
    Public Const EV_TYPE_STATUS As Short = 4
    Public Const EV_TYPE_X10_XMIT As Short = 16
    Public Const EV_TYPE_X10_OR_STATUS As Short = EV_TYPE_X10 + EV_TYPE_STATUS
    Public Const EV_TYPE_X10_SEND_OR_RECEIVE As Short = EV_TYPE_X10_XMIT + EV_TYPE_X10
    Public Const EV_TYPE_X10_SEND_OR_RECEIVE_OR_STATUS As Short = EV_TYPE_X10 + EV_TYPE_X10_XMIT + EV_TYPE_STATUS
    'rain 8net sensors
    'these are the types of sensors used
    Public Const rtiDAYOFWEEK As Short = 0
    Public Const rtiEVENODD As Short = 1
    Public Const rtiINTERVAL As Short = 2
    Public Const rtiMEASURED As Short = 3
    Public Const rtiCALCULATED As Short = 4
    'models - used as an index to the Guis
    Public Const rtiMODEL_NET As Short = 0
    Public Const rtiMODEL_RF As Short = 1
	Public Const rtiMODEL_X10 As Short = 2
	Public Const rtiMODEL_X10_2 As Short = 3
	Public Const rtiMODEL_HS As Short = 4
	Public Const rtiMODEL_UPB As Short = 5
	Public Const rtiMODEL_ETHER As Short = 6
    'used by x10else
    Public Const DigitalType As Short = 0
    Public Const OutputType As Short = 1
    Public Const AnalogType As Short = 2
    Public Const VariableType As Short = 3
    Public Const SMALL_NUMBER As Single = 0.0000001
    '
    Public rtsArrHC() As String
    Public rtsArrUC() As String

    ''' <summary>
    ''' Neither list is created here; both stay Nothing until assigned, so calling Add or Count
    ''' before setup throws NullReferenceException.
    ''' </summary>
    Public rtsZonesRunningList As List(Of String)
    Public rtsValveFailureList As List(Of String)

    Public rtiDebounceInterval As Integer

    Public rtiVersion As Short

    Public rtiNextScheduledZone As Short
    Public rtnSaturationInches As Single
    Public rtsDontVirtualDevice As String
    Public rtbVirtualDeviceEnableOption As Boolean
    Public rtiDontWindSpeed As Short
    Public rtiDontWindMinutes As Short
    Public rtsDontWindSpeed As String
    Public rtsDontTemperature As String
    Public rtiDontTemperature As Short

    ''' <summary>
    ''' Date fields start at Date.MinValue, earlier than any real date, so an elapsed-time
    ''' comparison against Now passes on its very first check.
    ''' </summary>
    Public rtdLastAWSDate As Date
    Public rtdLastNWSDate As Date
    Public rtdLastEPADate As Date
	Public rtdLastNWSBackupDate As Date
    Public rtdLastWeatherXMLBackupDate As Date

    ''' <summary>
    ''' Each of these is one shared reference for the whole program, Nothing until startup assigns
    ''' it, and every caller goes through that same instance.
    ''' </summary>
    Public oCommAndTimer As homeseerapp
    Public oTCPClient As TCPClient
    Public oHTTPServer As HTTPServer
    Public oxAP As xAP3
    Public oHSLink As HSLinkClass

    Public oConfigLink As ConfigLinkClass

    Public oSplash As splash

    ''' <summary>
    ''' These device arrays have no bounds here; their sizes come from a ReDim at run time, and
    ''' indexing them before that throws NullReferenceException.
    ''' </summary>
    Public rtoRain8Net() As Rain8Net
    Public rtoEtherRain() As EtherIO

    Public rtbService As Boolean

    Public rtbTrialButtonPressed As Boolean

    Public rtbSafety As Boolean
    Public rtiMaxCycles As Short
    Public rtbControlSystemSetupComplete As Boolean
    Public rtbDebugLog As Boolean

    Public rtdLastEvaluationTime As Date
    Public rtbASPStop As Boolean
    Public rtbASPManualStop As Boolean
    Public rtiUseETHistoryMode As Short
    Public rtnETLimit As Single
    Public rtiX10CommandDelay As Integer
    Public rtbSelfMonitoring As Boolean
    Public rtbDailyRestart As Boolean
    Public rtiSyringMode As Short
    Public rtnSyringET As Single
    Public rtiSyringTemp As Short
    Public rtdSyringTime As Date
    Public rtbFinishStatedZone As Boolean
    Public rtiAreaFert() As Integer
    Public rtbMetricWind As Boolean
    Public rtbMetricTemp As Boolean
    Public rtbMetricRain As Boolean
    Public rtnETDontLevel As Single
    Public rtiETDontDays As Short
    Public rtbETDont As Boolean
    Public rtnMaxDailyET As Single

    Public rtnSaturationInches100Percent As Single

    Public rtnET As Single
    Public rtsETSuffix As String

    Public Plugin_XAP_UID As String
    Public Plugin_XAP_SECONDARY_UID As String
	Public rtsMessageFileName As String
    Public gTypename As String
    Public rtdStartUpTime As Date
	Public rtbLogRestrictions As Boolean
	Public rtiLastRestriction As Short
    Public rtiBackupMode As Short
    Public rtiX10CommandedZone As Short
    Public rtiMonitorDetectedState As Short
    Public rtbEvaluateWaterNowActive As Boolean

    Public rtiTemperature As Short
    'this will allow an update of the Need to water informaton on the remote devices
    Public rtbNotInSeason As Boolean
    Public rtbPreviousModeIsAuto As Boolean

    Public rtiPriorDay As Short
    Public rtiPriorHour As Short
    Public rtnForecastInches As Single
    Public rtbMinDaysBetweenWater As Boolean
    Public rtiX10InterfaceOption As Short
    Public rtiRFInterfaceOption As Short

    ''' <summary>
    ''' It is declared Short while holding milliseconds, so the longest interval it can carry is
    ''' 32767 ms, about 32.8 seconds; rtiEtherPollOption further down has the same limit.
    ''' </summary>
    Public rtiRain8NetPollOption As Short 'in milliseconds
    Public rtiEtherRainPollOption As Short
    ''' <summary>
    ''' A non-generic Queue holds Object items, so whatever is dequeued comes back untyped and is
    ''' used through late binding under Option Strict Off. The queue is also Nothing until created.
    ''' </summary>
    Public rtoX10Collection As Queue


    'these stay constant.  they are used by the INetDemo.frm for the xap to send directly to the rain8Net
    Public rtsX10XapTargetAddress As String
    Public rtsRFXapTargetAddress As String
    '
    Public rtbParentIsStandAlone As Boolean 'used in Rain8NetClient

    Public rtbRain8NetCommTest As Boolean 'used in Rain8NET.cls
    Public rtbRain8UPBCommTest As Boolean
    Public rtbEtherRainCommTest As Boolean
    Public rtbHSLicenseVerified As Boolean
    '
    Public rtoDiscreteSensor As Sensor
    Public rtoRainSensor As Sensor
    Public rtoWindSensor As Sensor
    Public rtoHumiditySensor As Sensor
    Public rtoTemperatureSensor As Sensor
    Public rtoSolarSensor As Sensor
    Public rtoCurrentIconSensor As Sensor
    Public rtoForecastIconSensor As Sensor
    Public rtoForecastMaxSensor As Sensor
    Public rtoForecastMinSensor As Sensor
    Public rtoForecastRainSensor As Sensor
    Public rtoETSensor As Sensor
    Public rtoUVSensor As Sensor
    Public rtoRadiationSensor As Sensor

    Public rtnETMax As Single

    Public rtiTouchPredictionSeconds As Integer
    Public rtiTimePercentage As Integer

    Public rtsWeatherHawkIP As String

    Public rtbXapBSC As Boolean
    Public rtbXapWritelog As Boolean
    Public rtbXapWeather As Boolean


    'Remote receivers
    Public rtsThisComputer As String 'in TriggerCXNsXAP.cls
    Public rtsHouseCode As String
    Public rtsHouseCode2 As String

	Public rtbUpdateTimeInAutoOnly As Boolean
    '
    Public rtsStatusDevices() As String 'used in Reporting.frm
    Public rtbDontOddDays As Boolean
    Public rtbZoneMoistureSensorsUsed As Boolean
    '

    Public rtiTemporaryRestriction As Short

    Public rtbManualSoil As Boolean
    Public rtsRain8HouseCode As String
    Public rtiActiveArea As Short
    Public rtdNotificationTime As Date
    Public rtdPreviousTurnOnTime As Date
    Public rtbReEvaluateWaterNow As Boolean
    Public rtnLatitude As Double
    Public rtnLongitude As Double
    Public rtiGMToffset As Short
    Public rtiGMTMinuteOffset As Integer
    Public rtnMaxLightIndex As Single
    Public rtsSolarField As String
    Public rtsTemperatureField As String
    Public rtsSringTime As String 'used in setup
    '
    Public rtbDailySafety As Boolean
    Public rtbActionSafety As Boolean
    Public rtbPumpSafety As Boolean
    '
    'these values were moved to config.ini so they can be changed by using Notepad.
    '  they are seconds.
    Public rtiMaxAutoDuration As Short
    Public rtiMaxManualDuration As Short
    '
    Public rtsDayOfWeek() As String
    '
    Public rtoZoneKeyDictionary As Dictionary(Of String, String)
    Public rtoHomeseerDeviceDictionary As Dictionary(Of String, String)
    Public rtoAliasDictionary As Dictionary(Of String, Short)
    Public rtoXapReportingDictionary As Dictionary(Of String, xAPReport)
    ''' <summary>
    ''' Each key maps to a List(Of Short) holding several numbers, and each list has to be created
    ''' for its key before items are added to it.
    ''' </summary>
    Public rtoPumpDictionary As Dictionary(Of String, List(Of Short))
    Public rtoFertDictionary As Dictionary(Of String, List(Of Short))
    ''' <summary>
    ''' This is the only collection built at load. It uses CurrentCultureIgnoreCase, so keys that
    ''' differ only in case count as one key: adding "ab" after "AB" throws ArgumentException, and
    ''' lookups follow the current culture's casing rules.
    ''' </summary>
    Public rtoStationDictionary As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    Public rtoRain8NetIndexDictionary As Dictionary(Of String, Short)

    Public rtbReportETStatus As Boolean
    '
    Public rtoControlDeviceDictionary As Dictionary(Of String, Boolean)

    Public rtiRain8NetMasterUbound As Short
    Public rtiEtherRainMasterUbound As Short

    Public rtiEtherPollOption As Short 'in milliseconds

    Public rtsEtherPassword As String


    Public rtbEtherRainByIP As Boolean
    Public rtiEtherDelay As Integer
    '
    Public rtoBSCDeviceDictionary As Dictionary(Of String, Collection)
    '

    Public rtsStatusType() As String
    Public rtbExpertMode As Boolean

    Public rtsModuleType() As String
    Public rtoValveDictionary As Dictionary(Of String, Short)
    '
    Public rtiUseIEMode As Short
    Public rtsDecimal As String

    Public rtbZoneTurnOn() As Boolean
    Public rtdLastEmailTime As Date

    Public rtbUseDeviceValue As Boolean 'New in V2.8.1.3
	Public rtbSyncMoisture As Boolean 'New in V2.8.1.5
	Public rtiPreviousWindMinutes As Short 'New in V2.8.1.5
	Public rtbDisplaySoilMoisture As Boolean 'New in V2.8.1.6
	Public rtbRepeatRain8NetON As Boolean 'New in V2.8.1.6

    Public rtbWeatherASPActive As Boolean 'new in 2.8.3.1
	Public rtbEPAUV As Boolean 'new in v2.8.3.3
	Public rtdLastEPABackupDate As Date 'new in v2.8.3.3
	Public rtbContinueStartedAreas As Boolean 'new in v2.8.3.4
	Public rtbNoDirectControl As Boolean 'nww in v2.8.3.4
	Public rtbDisableAlias As Boolean 'new in v2.8.3.4
	Public rtsControlAlias() As String 'new in v2.8.3.4
	Public rtbTouchUpdateNeeded As Boolean 'new in v2.8.3.5
	Public rtiForecastModulo As Short 'new in v2.8.3.6
    Public rtbXapV13 As Boolean 'new in v2.8.3.7
	Public rtbPort3639 As Boolean 'new in 2.8.3.8
	Public rtsLastEPAUV As String 'new in v2.8.4.3
	Public rtbHWInitialized As Boolean 'new in v2.8.4.4
	Public rtbNonX10Alias As Boolean 'new in v2.8.4.5
	Public rtsLastZoneOn As String 'used only in Debug mode.  It is set in EvaluateWaterNow and opening the Debug tab and then Zones.  It can also be set in PhysicalZone events
	Public rtsLastNotifyMessage As String 'used in NotifyClass
	Public rtiSocketTimeout As Integer
	Public rtbInitializationActive As Boolean 'a flag to avoid entering data when the forms are initializing. 
    Public rtbExit As Boolean ' flag to stop all processing
    Public rtbRestart As Boolean
    Public rtsDebugFolder As String

    'WaterTank Handling.  This variable is gloabal to allow StartZone to use it.  It should be minimized as much as possible wit the object model
	Public rtiWaterTankLevel As Integer
    Public rtdPreviousWaterTankDate As Date
    Public rtnWaterTankFillRatePerHour As Single
    Public rtiPreviousSiteWater As Integer
	Public rtiWaterTankLevelMax As Integer 'the maximum allowed in the tank.  This takes care of the amount of evaporation that occurs
	Public rtiWaterTankLevelMin As Integer 'the minimum allowed in the tank to help maintain a safety supply in case of fire or to keep the pump control from the citmestatht (that's a misspeIled word)
	Public rtnMaxDebugSize As Double 'New in v2.8.4.6
    '
    Public rtbDelayedStart As Boolean
	Public rtnSolarIntensity As Single
    Public rtsSolarIntensity As String
    Public rtdSunriseTime As Date
    Public rtdSunsetTime As Date
    Public rtiForecastWithinDays As Short
    Public rtiForecastWithinLastDays As Short
    Public rtnForecastForInchesNext As Single
    Public rtnForecastForInchesPrior As Single
    Public rtnForecastForInchesToday As Single
    Public rtbForecastWithin As Boolean
    Public rtbForecastWithinLast As Boolean
    Public rtbForecastWithinToday As Boolean
    Public rtsValveProtectDevice As String
    Public rtiNotifyMinutes As Short
    Public rtbSiteWaterMeterNotified As Boolean
    ''' <summary>
    ''' Starting at -1 means there are no zones: a loop For i = 0 To rtiZoneUbound runs zero times
    ''' until the bound is set, and ReDim arr(rtiZoneUbound) at -1 produces an empty array.
    ''' </summary>
    Public rtiZoneUbound As Short = -1
    Public rtbNotificationOfAreaStarting As Boolean
    ''' <summary>
    ''' The per-zone arrays from here on are dynamic and Nothing until ReDim'd, so code indexing
    ''' them must run after sizing and keep each index within the bound they were given.
    ''' </summary>
    Public rtbZoneToBeWatered() As Boolean
    Public rtsZoneSoilSensorID() As String
    Public rtoZoneSoilSensor() As Sensor

    Public rtbZoneMinDaysRoundRobin() As Boolean
    Public rtnZoneRunTime() As Double
    Public rtnZoneMoistureIncrement() As Single
    Public rtsZoneDeviceCode() As String
    Public rtiZoneMaxCycles() As Short
    Public rtiZoneManualDuration() As Short
    ''' <summary>
    ''' This one is Short, so it holds at most 32767 seconds (about 9.1 hours), while the nearby
    ''' default and syringe Seconds arrays are Integer. Copying an Integer value into it narrows the
    ''' value and can overflow.
    ''' </summary>
    Public rtiZoneManualDurationSeconds() As Short
    Public rtiZoneManualDurationDefault() As Short
    Public rtiZoneWaterMeterReadingHour() As Integer
    Public rtiZoneFertMeterReadingHour() As Integer
    Public rtiZoneWaterMeterReading() As Integer
    Public rtiZoneFertMeterReading() As Integer
    Public rtiZoneWeekMinutes() As Integer
	Public rtiZoneCumMinutes() As Integer 'cumulative syring minutes
    Public rtiZoneSyringDuration() As Short 'in minutes.  cTimeToFinish
    Public rtiZoneSyringDurationSeconds() As Integer 'in seconds.  cTimeToFinish
    Public rtiZoneManualDurationDefaultSeconds() As Integer
    Public rtnZoneMoistureWhenCycleDone() As Single
    Public rtiZoneFlow() As Short
	Public rtdZoneTimeAtTurnOn() As Date
	Public rtiZoneFlowMax() As Short
    Public rtbZoneFlowNotified() As Boolean
	Public rtnZoneRainFactor() As Single
	Public rtbZoneExitManualControl() As Boolean 'Set to true when Area and/or Zone manual control form exits.  It is used to exit manual control especially for the simulator
    Public rtnZoneFertFactor() As Single
	Public rtnZoneDrainFactor() As Single
	Public rtsZoneAlias() As String
	Public rtbZoneManualEnable() As Boolean
	Public rtbZoneManualFailed() As Boolean
	Public rtdZoneDeviceLastChange() As Date 'cTimeOfLastCommand
	Public rtbZoneAutoDisable() As Boolean
	Public rtiZoneArea() As Short
	Public rtiZoneSyringDone() As Short
	Public rtnZoneWaterRate() As Single
	Public rtiZoneRoundRobinDelay() As Short
	Public rtiZoneRoundRobinCount() As Short
	Public rtnZoneCalculatedMoistureLevel() As Single
	Public rtnZoneMeasuredMoistureLevel() As Single
	'This indicates when a measured zone has hot soil and will not water for an evaluation period
	Public rtbZoneMeasuredThresholdReached() As Boolean
	'When an object is not definly watered, as after a rain delay, PreviousCalc.. is used to calculate the decrease in
	Public rtnZonePreviousCalculatedMoistureLevel() As Single
	Public rtbZoneToBeWateredCheck() As Boolean
	Public rtbZoneWateredToday() As Boolean
	Public rtbZoneAutoWateredToday() As Boolean
	Public rtnZoneAutoRunTime() As Double
	Public rtbZoneCarryover() As Boolean
	Public rtbZoneStartedToday() As Boolean
	Public rtiZoneCarryoverTimeSlot() As Short
	Public rtiZoneWaterUseToday() As Integer
	'water use limits
    Public rtiZoneWaterUseHour() As Integer
    Public rtiZoneFertUseToday() As Integer

    Public rtsActionListDeviceCode() As String
    Public rtsActionListAction() As String
    Public rtiActionDuration() As Short
    Public rtdActionListTime() As Date
    'some Ethernet Rain8s will have multiple sprinkler areas linked to them
    ' when true Ethernet Rain8 is controlling multiple areas
    Public rtbEtherInMultipleAreas As Boolean
    ''' <summary>
    ''' This holds eight counters, one per area index 0 to 7.
    ''' </summary>
    Public rtiEtherInAreaCount(7) As Short
    'global extended properties
    Public rtbDontEvenDays As Boolean
    Public rtbInternalValveCommand As Boolean
    Public rtiWaterUseLimitOption As Integer
    ''' <summary>
    ''' Long in VB is 64-bit, so these limits can go beyond the Integer range used by the per-zone
    ''' meter fields.
    ''' </summary>
    Public rtiWaterUseLimit As Long
    Public rtbWaterUseExceeded As Boolean

    Public rtiAreaUbound As Short
    Public rtbZoneStopTomorrow As Boolean
    Public rtnDurationFactor As Single
    Public rtsOverrideDeviceCode As String
    Public rtsSeasonalDeviceCode As String
	''' <summary>
	''' Per-area arrays declared with (7) hold eight entries, indices 0 to 7. They are created at
	''' load and start at 0, False, or Nothing for strings and objects.
	''' </summary>
	Public rtiAreaForecastWithinDays(7) As Short

    Public rtiAreaForecastWithinLastDays(7) As Short
	Public rtnAreaForecastForInchesNext(7) As Single
	Public rtnAreaForecastForInchesPrior(7) As Single
	Public rtnAreaForecastForInchesToday(7) As Single
	Public rtbAreaAllowTomorrowInhibit(7) As Boolean
	Public rtbAreaOversaturationAccounting(7) As Boolean
	Public rtbAreaForecastWithin(7) As Boolean
	Public rtbAreaForecastWithinLast(7) As Boolean
	Public rtbAreaForecastWithinToday(7) As Boolean
	Public rtbAreaCarryover(7) As Boolean
	Public rtbAreaStartNextTimeOption(7) As Boolean
	Public rtiAreaDelayedETStartState(7) As Short
	Public rtbAreaDontOddDays(7) As Boolean
	Public rtbAreaDontEvenDays(7) As Boolean
	Public rtbAreaSyncMoisture(7) As Boolean
	Public rtsAreaDontWindSpeed(7) As String
	Public rtsAreaDontWindMinutes(7) As String
	Public rtsAreaDontTemperature(7) As String
	Public rtiAreaFirstZone(7) As Short
	Public rtbAreaEvenDays(7) As Boolean
    Public rtiAreaControlStrategy(7) As Short
    Public rtsAreaPumpDeviceCode(7) As String
    Public rtbAreaPumpNormalLogic(7) As Boolean
    Public rtnAreaCalcMoistureLevel(7) As Single
    Public rtsAreaMeasuredDevice(7) As String
    Public rtiAreaMeasuredHysteresis(7) As Short
    Public rtdAreaIntervalStart(7) As Date
    Public rtiAreaIntervalDays(7) As Short
    Public rtiAreaIntervalDaysCount(7) As Short
    Public rtiAreaZonesDefined(7) As Short
    Public rtiAreaSequence(7) As Short
    Public rtdAreaMasterRoundRobinTime(7) As Date
    Public rtiAreaMasterRoundRobinDelay(7) As Integer
    Public rtiAreaRoundRobinDelay(7) As Integer
    Public rtdAreaMasterInterZoneTime(7) As Date
    Public rtiAreaMasterInterZoneDelay(7) As Integer
    Public rtiAreaInterZoneDelay(7) As Integer
    Public rtbAreaSlaveValve(7) As Boolean
    ''' <summary>
    ''' rtbAreaDontDayofWeek(6) is seven flags shared by all areas, while rtbAreaDayOfWeek(7, 6)
    ''' gives every area its own row of seven, 8 x 7 = 56 flags in all.
    ''' </summary>
    Public rtbAreaDontDayofWeek(6) As Boolean
    Public rtbAreaDayOfWeek(7, 6) As Boolean
    ''' <summary>
    ''' Declared with (8), this holds nine entries, one more than the (7) area arrays;
    ''' rtsAreaWaterMeter, rtiAreaFlow, rtsAreaFertMeter and rtiAreaMinutesRemaining further down
    ''' have the same nine.
    ''' </summary>
    Public rtbAreaCalculateFlow(8) As Boolean
    Public rtiAreaZonesPerArea(7) As Short
    Public rtiAreaWaterMeterAtMidnight(7) As Integer
    Public rtoAreaWaterSensor(7) As Sensor
    Public rtoAreaSoilSensor(7) As Sensor
    Public rtnAreaGallonsPerCount(7) As Single
    Public rtoAreaDiscreteSensor(7) As Sensor
    Public rtsAreaCurrentZone(7) As String
    Public rtsAreaNextZone(7) As String
    Public rtsAreaLastZone(7) As String
    Public rtiAreaMaxZonesOn(7) As Short
    Public rtiAreaMaxFlow(7) As Short
    Public rtbCountOrVolume(7) As Boolean
    Public rtiAreaTemporaryRestriction(7) As Short
    ''' <summary>
    ''' Each area gets 24 text slots here. rtiAreaTimeBias, rtiAreaStartTime and rtnAreaDurationTime
    ''' further down share the same 8 x 24 shape, so any index pair valid in one is valid in the
    ''' others.
    ''' </summary>
    Public rtspAreaStartTime(7, 23) As String
    Public rtspAreaDurationTime(7, 23) As String
    Public rtspAreaTimeBias(7, 23) As String

    ''''''''''''''''''''''''''''''''End of Adding fields
    Public rtnAreaMeasuredMoistureLevel(7) As Single
    Public rtnAreaMeasuredMinThreshold(7) As Single
    Public rtnAreaMeasuredMaxThreshold(7) As Single
    Public rtnAreaMeasuredThreshold(7) As Single
    Public rtnAreaMeasured100Percent(7) As Single
    Public rtnAreaMeasured0Percent(7) As Single
    Public rtbAreaDrynessSensor(7) As Boolean
    Public rtbAreaMoistureByZone(7) As Boolean
    'These values are only used with non calculated moisture sensors
    Public rtiAreaLastZone(7) As Short
    Public rtbAreaMeasuredThresholdReached(7) As Boolean
    Public rtsAreaMinDays(7) As String
    Public rstAreaMaxDays(7) As String
    Public rtiAreaTimeBias(7, 23) As Short
    Public rtiAreaStartTime(7, 23) As Integer
    Public rtnAreaDurationTime(7, 23) As Single
    ''' <summary>
    ''' This is 8 areas by 12 entries; rtnMonthET0 further down also has 12 entries, indices 0 to
    ''' 11.
    ''' </summary>
    Public rtiAreaTimeFactorPercentage(7, 11) As Integer
    Public rtbAreaCycleActive(7) As Boolean
    Public rtbAreaIsUsed(7) As Boolean
    ''' <summary>
    ''' The don't-water hour tables give each area 12 entries, and rtbAreaDontWaterDays adds seven
    ''' flags per entry, 8 x 12 x 7 = 672 flags in all.
    ''' </summary>
    Public rtiAreaDontWaterHoursStart(7, 11) As Short
    Public rtiAreaDontWaterHoursEnd(7, 11) As Short
    Public rtbAreaDontWaterDays(7, 11, 6) As Boolean
    Public rtbAreaAnyInhibit(7) As Boolean
    Public rtiAreaNextStartTime(7) As Integer
    Public rtsAreaFertDeviceCode(7) As String
    Public rtiAreaNextStartTimeRestart(7) As Integer
    Public rtiAreaTimeSlot(7) As Short
    Public rtiAreaTimeSlotRestart(7) As Short
    Public rtbAreaWaterMeterNotified(7) As Boolean
    Public rtiAreaWaterMeterMax(7) As Integer
    Public rtiAreaRoundRobinCount(7) As Short
    Public rtbAreaFertValveRequestedOn(7) As Boolean
    Public rtbAreaFertValveRequestedOff(7) As Boolean
    Public rtnAreaNextStartDuration(7) As Single
    Public rtiAreaContinueStartedArea(7) As Short
    Public rtsAreaMaxOnDuration(7) As String
    Public rtsAreaMinRechargeTime(7) As String
    Public rtiAreaWaterLevel(7) As Short
    Public rtbAreaAddDeltaMoistureForCycle(7) As Boolean
    Public rtbAreaContinuousWaterUseExceeded(7) As Boolean
    Public rtbAreaVirtualDeviceEnableOption(7) As Boolean
    Public rtiAreaWaterUseLimit(7) As Long
    Public rtbAreaWaterUseExceeded(7) As Boolean
    Public rtiAreaWaterUseLimitOption(7) As Integer
    Public rtnAreaWaterLeakDays(7) As Double
    Public rtnAreaWaterLeakPercentage(7) As Double
    Public rtsAreaWaterMeter(8) As String
    Public rtiAreaFlow(8) As Integer
    Public rtsAreaFertMeter(8) As String
    Public rtiAreaMinutesRemaining(8) As Integer
    ''' <summary>
    ''' These program-wide don't-water hours have three entries, indices 0 to 2, and are separate
    ''' from the per-area tables above.
    ''' </summary>
    Public rtiDontWaterHoursStart(2) As Short
    Public rtiDontWaterHoursEnd(2) As Short

    '
    'These are converted to the rtsStationID on startup
	Public rtsZipCode As String
    ''' <summary>
    ''' Each holds four entries, the same count as rtiINET_AWS0 to rtiINET_AWS3 and as
    ''' rtdLastInternalAWSDate(3) further down.
    ''' </summary>
    Public rtsStationID(3) As String
    Public rtsWUStationID(3) As String
    '
	'Sensor location.  Local/Computed/Io/IoConjunctionString/None.  cWEATHER_SENSOR_ + Local, Computed, Io, IoConjunctionString, or None
    'optionly this can be an external website
	Public rtiWeatherSensorSource(12) As Short
    '
    Public rtnETHistory As Single
    Public rtnETHistoryMonth As Single
    '

    Public rtbCarryover As Boolean
    'AWS variables
    Public rtdLastInternalAWSDate(3) As Date
    Public rtnMonthET0(11) As Single

    '
    Public rtsINET_Data(8) As String

    ''' <summary>
    ''' The nine slots match the rtiINET_ indices, and each element is Nothing until a Timer is
    ''' created. A System.Timers.Timer raises Elapsed on a thread-pool thread, so its handlers reach
    ''' these shared fields from a different thread than the one that set them up, and nothing in
    ''' this module serializes that access.
    ''' </summary>
    Public rtoINET_Timer(8) As System.Timers.Timer
    '
    'Rain8Net streaming device
    Public rtbRain8NetSendBusy As Boolean

#Region "Master Class Definitions"

    ''' <summary>
    ''' Each of these holds one shared instance per device or protocol class and stays Nothing until
    ''' startup creates it.
    ''' </summary>
    Public oRain8Class As Rain8
    Public oEtherClass As EtherRain
    Public oRain8UPBClass As Rain8UPB
    Public oRain8X10Class As Rain8RFX10
    Public oCM11AClass As CM11A
    Public oW800Class As W800
    Public oCrestronClass As Crestron
    Public oRealTimeClass As RealTime
    Public oCommandFusion As CommandFusion
    ''' <summary>
    ''' The values are Integer arrays, created elsewhere along with the dictionary. An array stored
    ''' here is shared by reference, so changing one of its elements changes it for every holder of
    ''' that array.
    ''' </summary>
    Public HS3DeviceControlDictionary As Dictionary(Of String, Integer())

#End Region

End Module
