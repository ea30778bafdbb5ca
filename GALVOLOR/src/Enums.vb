''' <summary>
''' Zero-based status index, the index into rtsStatusDevices (HSPI.vb), as FormatHTML matches it
''' against iStatusIndex - 1. AHrsSince1 to AHrsSince9 are compared with iStatusIndex itself, the
''' area and site status devices 45 to 53.
''' </summary>
Public Enum ReportTypes As Short
    Rain1To5 = 27
    Rain31To35 = 31
    UtoMax = 36
    UtoMaxArchive = 37
    UtoMaxSeason = 38
    UtoMaxCrop = 39
    UtoMaxCropDaily = 40
    UtoMaxSeasonDaily = 41
    UtoMaxArchiveDaily = 42
    UtoMaxMoDaily = 43
    AHrsSince1 = 45
    AHrsSince9 = 53
    WindAverage = 62
    DailyRain = 63
    WindAverageArchive = 66
    DailyRainArchive = 67
    ExtTemp = 68
    IntTemp = 69
    ExtHum = 70
    Forecast = 71
    Forecast8 = 72
    Forecast24 = 73
    ForecastD2 = 74
    ForecastD3 = 75
    ETRain = 76
    Lux = 77
    SolarRadiation = 78
    SolarArchive = 79
    ETRainArchive = 80
    ETUto = 81
    ETUtoArchive = 82
    WaterUsed = 83
    DailyFlow = 84
    Current = 88
    Weather = 89
    Mode = 90
    NewVer = 93
End Enum

''' <summary>
''' X10 function codes as sent to the CM11A and the RF interface: 2 is on, 3 is off.
''' </summary>
Public Enum X10CommandEnum As Byte
    X10On = 2
    X10Off = 3
End Enum

''' <summary>
''' Version codes of rtiVersion and gLicensedVersion ("Homeseer Devices", "Version"): 0 basic,
''' 1 standard, 2 professional, 3 trial.
''' </summary>
Public Enum ProgramType As Short
    Lawn = 0
    Professional = 2
    Enterprise = 3
End Enum

Public Enum VersionNumber As Short
    Classic = ProgramType.Lawn
End Enum

''' <summary>
''' Index into rtsModuleType: NET, RF, X10, X10-2, HS, UPB, ETHER.
''' </summary>
Public Enum ModuleType As Short
    Rain8 = 0
    Rain8Support = 4
    PowerController = 4
    Rain8UPB = 5
    Etherrain = 6
End Enum

Public Enum Rain8TypeEnum As Short
    rNet = ModuleType.Rain8
    rUPB = ModuleType.Rain8UPB
End Enum

Public Enum NetworkTypeEnum As Short
    Rain8Net = ModuleType.Rain8
    EtherRain = ModuleType.Etherrain
End Enum

''' <summary>
''' Host device status: 2 on, 3 off, 17 unknown.
''' </summary>
Public Enum DeviceStatus As Short
    ON_ = 2
    OFF_ = 3
    DISABLED = 17
End Enum

Namespace ePlugIn
    Public Enum ExternalStatus As Short
        iStat_On = DeviceStatus.ON_
        iStat_Off = DeviceStatus.OFF_
    End Enum
End Namespace

Namespace Homeseer
    ''' <summary>
    ''' What DeviceExists returns for a missing device.
    ''' </summary>
    Public Enum HomeseerHSEvent
        EVENT_DEVICE_NOT_FOUND = -1
    End Enum
End Namespace

Public Enum HOMESEER_STATUS As Short
    OK = 0
End Enum

''' <summary>
''' rtiX10InterfaceOption ([RAIN8SETUP] X10InterfaceOption).
''' </summary>
Public Enum cmX10InterfaceType As Short
    CM11 = RTData.rtiX10_INTERFACE_INTERNAL
    XAP = RTData.rtiX10_INTERFACE_XAP
End Enum

''' <summary>
''' Measured input source, the index into arrInputSource.
''' </summary>
Public Enum InputSource As Short
    Weather_Underground_Web = GlobalData.INPUT_CONTROL_XAP
    Local_Data_File_CSV_File = GlobalData.INPUT_CONTROL_CSV
End Enum

''' <summary>
''' Sensor.Source, the weather sensor source and index into arrWeatherSource.
''' </summary>
Public Enum SensorSource As Short
    WEBPAGE = 0
    HomeSeerDevice = 4
    CumulusUVTemperature = 7
    EPA_UV = 10
End Enum

Public Enum SourceType As Short
    EPA_UV = SensorSource.EPA_UV
End Enum

Public Enum enumObjects As Short
    eDeviceVal = SensorSource.HomeSeerDevice
End Enum

''' <summary>
''' Sensor.FunctionType; 11 is the on/off sensor.
''' </summary>
Public Enum SensorFunction As Short
    Current = 11
End Enum

''' <summary>
''' rtiAreaControlStrategy: 0 day of week, 1 even/odd, 2 interval, 3 measured, 4 ET.
''' </summary>
Public Enum ControlStrategy As Short
    SoilMeasured = 3
    CalculatedPercent = 4
End Enum

Public Enum eZoneControlStrategy As Short
    CONSTRAINEDMOISTURE = ControlStrategy.SoilMeasured
End Enum

''' <summary>
''' Interview step numbers, as in the "InterviewDone" keys.
''' </summary>
Public Enum eInterviewQuestions As Short
    UseMonthlyWateringFactors = GlobalData.CalendarSchedulingSetup
End Enum

Public Enum ValveType As Short
    Rain8Valve = GlobalData.WiringCount
End Enum

''' <summary>
''' Path codes of LogValveAction, logged only; the other callers pass 1 and 2.
''' </summary>
Public Enum ValveRemark As Short
    EmergencyShutdown = 3
End Enum

''' <summary>
''' Path codes of AddAction, logged only; the other callers pass 1 to 12.
''' </summary>
Public Enum Recovery As Short
    Manual = 13
End Enum

Public Enum MonitorDetectedStateEnum As Short
    None = 0
End Enum
