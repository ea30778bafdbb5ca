' Configuration and start-up routines for a HomeSeer plugin that read the plugin INI file and set
' shared module-level globals. They cover xAP identifiers, remote-input serial ports, the database
' type, path and connection, regional unit defaults, a per-zip-code setup download, and an ordered
' device list for xAP reporting. ReadDualIniInfo must set the database type through
' SetDatabaseType before it calls GetDatabasePath, because that function's extension handling
' depends on UseSQLite and gSQL. Errors in every routine except SetXapUID are caught and logged
' rather than raised.
Imports HomeSeerAPI
Imports Scheduler

Partial Module ASPInit
    ''' <summary>
    ''' Every INI read and write in this module goes to this file, except the HomeSeer port, which
    ''' comes from gSettingsFile.
    ''' </summary>
    Private Const gINIFile As String = RTData.dalraToIniFile
    ''' <summary>
    ''' Most string values read from the INI have each DQ character removed, so quoted and unquoted
    ''' entries give the same text.
    ''' </summary>
    Private Const DQ As String = GlobalData.q

    ''' <summary>
    ''' Chooses between two formats of primary and secondary UID depending on rtbXapV13, so it must
    ''' run after that flag is set.
    ''' </summary>
    Public Sub SetXapUID()
        If rtbXapV13 Then
            Plugin_XAP_UID = "FF.0008:0000"
            Plugin_XAP_SECONDARY_UID = "FF.0009:0000"
        Else
            Plugin_XAP_UID = "FF000800"
            Plugin_XAP_SECONDARY_UID = "FF000900"
        End If
    End Sub

    ''' <summary>
    ''' Creates a HomeSeer device only when sDC has at least two characters and no device with that
    ''' code exists yet. Existing devices are left untouched.
    ''' </summary>
    Public Sub CheckHSDevice(ByVal sDC As String, ByVal sName As String, ByVal sIOMisc As String)
        Dim iHandle As Integer
        Dim oDevice As Object
        Dim oDeviceRef As Object

        Try
            If Len(sDC) > 1 Then
                If hs.DeviceExists(sDC) = -1 Then
                    'We need to create it as new
                    UseNextVirtualDevice(sDC.Substring(0, 1), "Sprinklers", sName, CShort(Val(sDC.Substring(1))), 99, sIOMisc)

                    ' The device is looked up again after creation, and it is only configured if
                    ' that lookup now finds it.
                    iHandle = hs.DeviceExists(sDC)
                    If iHandle > -1 Then
                        oDevice = hs.GetDevice(iHandle)
                        oDeviceRef = oDevice

                        oDeviceRef.Dev_type_string = "Sprinkler Control"
                        oDeviceRef.Interface = ""

                        If HS3 Then
                            ' On/off buttons are added only under HS3.
                            oHS.Device_OnOff_Buttons(oDevice)
                        End If

                        oDeviceRef = Nothing
                        oDevice = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "CheckHSDevice", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On legacy INI versions (1 or lower), the voice, direct-control and alias flags are forced
    ''' off instead of read. For later versions, each flag is true only when its INI value equals 1.
    ''' </summary>
    Private Sub RemoteIni()
        Try
            If rtiVersion <= 1 Then
                'These were not identified in earlier version files. We will set to false so that upgrade from legacy ini will not break
                gEnableVoice = False
                rtbNoDirectControl = False
                rtbDisableAlias = False
            Else
                gEnableVoice = CBool(Val(hs.GetIniSetting("REMOTE", "Voice", "0", gINIFile)) = 1)
                rtbNoDirectControl = CBool(Val(hs.GetIniSetting("REMOTE", "NoDirectControl", "0", gINIFile)) = 1)
                rtbDisableAlias = CBool(Val(hs.GetIniSetting("REMOTE", "DisableAlias", "0", gINIFile)) = 1)
            End If

            ' An existing W800 handler is shut down only when its saved start-up port differs from
            ' the INI port. The reference is then dropped in either case.
            If oW800hs IsNot Nothing AndAlso (GetSetting("W800RF32", "Startup", "ComPort", "") <> hs.GetIniSetting("REMOTE", "W800Port", "", gINIFile)) Then oW800hs.ShutdownIO()
            oW800hs = Nothing

            ' Serial ports and the debounce interval are read and opened only when
            ' rtbParentIsStandAlone is set.
            If rtbParentIsStandAlone Then
                gCrestronPort = hs.GetIniSetting("REMOTE", "CrestronPort", "", gINIFile)
                gW800IP = hs.GetIniSetting("REMOTE", "W800IP", "", gINIFile)
                gW800Port = hs.GetIniSetting("REMOTE", "W800Port", "", gINIFile)
                rtiDebounceInterval = CInt(Val(Replace(hs.GetIniSetting("REMOTE", "DebounceInterval", "1000", gINIFile), DQ, "")))
                ' A debounce outside 200 to 2000 falls back to 1000. For example, 150 or 2500 both
                ' become 1000, while 200 and 2000 are kept.
                If rtiDebounceInterval < 200 Or rtiDebounceInterval > 2000 Then
                    rtiDebounceInterval = 1000
                End If
                If IsNumeric(gW800Port) Then
                    gW800PortOpened = oW800Class.InitW800CommPort(gW800Port)
                    If Not gW800PortOpened Then
                        hsWritelog(Plugin_Name, "Unable to Open Port " & gW800Port & " for W800.  No RF input available for Remote Operations")
                    End If
                End If

                ' A port is opened only when its INI value is numeric. A failure to open is
                ' logged, but does not stop the remaining setup.
                If IsNumeric(gCrestronPort) Then gCrestronPortOpened = oCrestronClass.InitCrestronCommPort(gCrestronPort)
                If IsNumeric(gCrestronPort) AndAlso Not gCrestronPortOpened Then
                    hsWritelog(Plugin_Name, "Unable to Open Port " & gCrestronPort & " for Crestron.  No serial input available for Panel Operations")
                End If

            End If
        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "RemoteIni", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the zip code on success. It returns "?????" when the input is not exactly five
    ''' numeric characters, when the download is empty, or when any exception occurs.
    ''' </summary>
    Public Function ZipCode_Change(ByVal sZip As String) As String
        Dim ZipSetup() As String
        Dim ZipSetupRow() As String
        Dim sRowLabel As String
        Dim iAlpha As Short
        Dim bFoundStation As Boolean

        Try
            ZipCode_Change = "?????"
            If Len(sZip) <> 5 Or Not IsNumeric(sZip) Then
                Exit Function
            End If

            ' The request uses slot 0, and this loop blocks the caller, polling every 300 ms until
            ' that slot's timer is disabled. The response is then read from rtsINET_Data(0).
            oTCPClient.GetURL(0, "http://irrigation-data.example/dalraTo_setup.asp?zip=" & sZip)
            While rtoINET_Timer(0).Enabled
                Threading.Thread.Sleep(300)
            End While
            ' The HTML tags are removed case-insensitively, leaving a "|"-separated list of
            ' label=value rows.
            gZipDownload = Replace(Replace(rtsINET_Data(0), "<HTML>", "", 1, -1, CompareMethod.Text), "</HTML>", "", 1, -1, CompareMethod.Text)
            If gZipDownload = "" Then
                hsWritelogNoBlink(Plugin_Name, "Environmental Statistics download for zip " & sZip & " was not successful")
                Exit Function
            End If
            ZipSetup = Split(gZipDownload, "|")
            bFoundStation = False
            For iAlpha = 0 To ZipSetup.Length - 1
                If Trim(ZipSetup(iAlpha)) <> "" Then
                    ZipSetupRow = Split(ZipSetup(iAlpha), "=")
                    sRowLabel = ZipSetupRow(0)
                    ' Any label of seven or more characters starting with "Station" is treated as
                    ' a station row. Its value is split on ";", so "Station1=ABC;Main" calls
                    ' SaveStation("ABC", "Main").
                    If sRowLabel <> "" AndAlso sRowLabel.Length > 6 AndAlso sRowLabel.Substring(0, 7) = "Station" Then
                        ZipSetupRow = Split(ZipSetupRow(1), ";")
                        ' A row lacking "=" or ";" makes an index fail, and the Catch then returns
                        ' "?????". Rows already processed stay saved.
                        SaveStation(ZipSetupRow(0), ZipSetupRow(1))
                        bFoundStation = True
                    ElseIf sRowLabel = "Latitude" Then
                        hs.SaveIniSetting("Homeseer Devices", "Latitude", ZipSetupRow(1), gINIFile)
                    ElseIf sRowLabel = "Longitude" Then
                        hs.SaveIniSetting("Homeseer Devices", "Longitude", ZipSetupRow(1), gINIFile)
                    ElseIf sRowLabel = "Evap" Then
                        hs.SaveIniSetting("Homeseer Devices", "Evap", ZipSetupRow(1), gINIFile)
                    Else
                        If rtbDebugLog Then hsWritelog(Plugin_Name & " Debug", "Unrecognized Setup Download " & ZipSetup(iAlpha))
                    End If
                End If
            Next
            ' Nearest stations are looked up from the zip only when the download held no station
            ' rows.
            If Not bFoundStation Then FindNearestStations(sZip)

            ZipCode_Change = sZip
        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "ZipCode_Change", ex.Message)
            ZipCode_Change = "?????"

        End Try
    End Function

    '--------ReadDualIniInfo----------
    Private Sub ReadDualIniInfo()
        Dim sUseSQL As String
        Dim bUseSQL As Boolean
        Dim bUseMySQL As Boolean
        Dim bUseSQLite As Boolean
        Dim sSQLSource As String
        Dim sSQLUsername As String
        Dim sSQLPassword As String
        Dim sGxTemperatureDatabase As String

        Try
            ' Reads the refresh interval, database settings and server address into globals.
            gStatusRefresh = Replace(hs.GetIniSetting("Homeseer Devices", "StatusRefresh", "60", gINIFile), DQ, "")

            bUseSQL = UseSQL
            bUseMySQL = UseMySQL
            bUseSQLite = UseSQLite
            sSQLSource = SQLSource
            sSQLUsername = SQLUsername
            sSQLPassword = SQLPassword
            sGxTemperatureDatabase = gTemperatureDatabase

            sUseSQL = hs.GetIniSetting("Homeseer Devices", "UseSQL", "", gINIFile)
            ' This sets the database-type flags that SetConnectionString and GetDatabasePath read,
            ' so it has to come before both.
            SetDatabaseType(sUseSQL)

            SQLSource = Replace(hs.GetIniSetting("Homeseer Devices", "SQLSource", "", gINIFile), DQ, "")
            SQLUsername = Replace(hs.GetIniSetting("Homeseer Devices", "SQLUserName", "", gINIFile), DQ, "")
            SQLPassword = Replace(hs.GetIniSetting("Homeseer Devices", "SQLPassword", "", gINIFile), DQ, "")
            ' Runs only after source, username and password have all been assigned.
            SetConnectionString()

            ' When the INI has no Database entry, the default is Plugin_Name.mdb inside the
            ' plugin's data folder. GetDatabasePath then adjusts the extension or strips the path
            ' depending on the database type.
            gTemperatureDatabase = GetDatabasePath(Replace(hs.GetIniSetting("Homeseer Devices", "Database", _
                gDataPath & Slash & "Data" & Slash & Plugin_Name & Slash & Plugin_Name & ".mdb", gINIFile), DQ, ""))
            If (gTemperatureDatabase <> "") And (InStr(gTemperatureDatabase, ":") = 0) And (InStr(gTemperatureDatabase, "\\") = 0) And gSQL = 0 Then
                gTemperatureDatabase = gDataPath & Slash & "Data" & Slash & Plugin_Name & Slash & gTemperatureDatabase
            End If

            sHomeseerPort = Replace(hs.GetIniSetting("Settings", "svrport", "80", gSettingsFile), DQ, "")
            Server = "http://" & Replace(hs.GetIniSetting("Homeseer Devices", "Server", "localhost", gINIFile), DQ, "") & ":" & sHomeseerPort

        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "ReadDualIniInfo", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' A non-empty name with no ":" or "\\" is treated as relative when gSQL is 0, and is placed
    ''' under gDataPath\Data\Plugin_Name.
    ''' </summary>
    Public Function GetDatabasePath(ByVal sName As String) As String
        Dim sGxIcon As String
        Dim iPos As Integer, iPeriod As Integer

        Try
            sGxIcon = sName
            If (sGxIcon <> "") And (InStr(sGxIcon, ":") = 0) And (InStr(sGxIcon, "\\") = 0) And gSQL = 0 Then
                sGxIcon = gDataPath & Slash & "Data" & Slash & Plugin_Name & Slash & sGxIcon
            End If
            If UseSQLite Then
                ' For SQLite, the text after the last "." is replaced with ".db", or ".db" is
                ' appended when there is no ".". For example, "Temps.mdb" becomes "Temps.db".
                If sGxIcon = "" OrElse sGxIcon.Substring(sGxIcon.Length - 3).ToLower = ".db" Then
                Else
                    iPos = InStrRev(sGxIcon, ".")
                    If iPos = 0 Then iPos = sGxIcon.Length + 1
                    sGxIcon = sGxIcon.Substring(0, iPos - 1) & ".db"
                End If
            Else
                If gSQL = 0 Then
                    ' When gSQL is 0, an empty name becomes the default Plugin_Name.mdb path. Any
                    ' other extension is swapped for ".mdb", so "Rain.txt" becomes "Rain.mdb" and
                    ' "Rain" becomes "Rain.mdb".
                    If sGxIcon = "" Then
                        sGxIcon = gDataPath & Slash & "Data" & Slash & Plugin_Name & Slash & Plugin_Name & ".mdb"
                    ElseIf sGxIcon.Substring(sGxIcon.Length - 4).ToLower = ".mdb" Then
                    Else
                        iPos = InStrRev(sGxIcon, ".")
                        If iPos = 0 Then iPos = sGxIcon.Length + 1
                        sGxIcon = sGxIcon.Substring(0, iPos - 1) & ".mdb"
                    End If
                Else
                    ' For a server database, a name containing "." loses its extension and any
                    ' folder before the last Slash. For example, "C:\Data\Temps.mdb" becomes
                    ' "Temps", while a name without "." is returned unchanged.
                    If InStr(sGxIcon, ".") > 0 Then
                        iPeriod = InStrRev(sGxIcon, ".")
                        If sGxIcon <> "" Then
                            sGxIcon = sGxIcon.Substring(0, iPeriod - 1)
                            iPeriod = InStrRev(sGxIcon, Slash)
                            If iPeriod > 0 Then sGxIcon = sGxIcon.Substring(iPeriod)
                        End If
                    End If
                End If
            End If
            Return sGxIcon

        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "ReadDualIniInfo", ex.Message)
            ' On an exception, the original name is returned under the plugin data folder, with no
            ' extension handling.
            Return gDataPath & Slash & "Data" & Slash & Plugin_Name & Slash & sName
        End Try

    End Function

    Public Sub CommonIniPre()
        ' These arrays are reset to one element outside the Try, so they are cleared even if later
        ' steps fail.
        ReDim rtsActionListDeviceCode(0)
        ReDim rtsActionListAction(0)
        ReDim rtdActionListTime(0)
        Try
            SprinklerFields = Split("Moisture,MinutesCum", ",")
            rtsDayOfWeek = Split("Sunday,Monday,Tuesday,Wednesday,Thursday,Friday,Saturday", ",")
            gViewSelected = (hs.GetIniSetting("HIDE", "ViewSelected", "false", gINIFile) <> "false")
            iForecastIconIndex = 0
            rtiGMTMinuteOffset = TimeZoneNet.GetCurrentTimeBias
            ' CShort rounds half to even, so a bias of 330 minutes gives 6 and 270 gives 4.
            rtiGMToffset = CShort(rtiGMTMinuteOffset / 60)
            ' A bias below 180 or above 540 minutes selects metric units with a "," decimal
            ' character. For example, 0 gives metric and 300 gives imperial with ".".
            If rtiGMTMinuteOffset < 180 Or rtiGMTMinuteOffset > 540 Then
                rtbMetricTemp = True : rtbMetricRain = True : rtbMetricWind = True : decimalCharacter = ","
            Else
                rtbMetricTemp = False : rtbMetricRain = False : rtbMetricWind = False : decimalCharacter = "."
            End If
            rtoBSCDeviceDictionary.Clear()
        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "CommonIniPre", ex.Message)
        End Try
    End Sub

    Private Sub ReadZones()

    End Sub

    ''' <summary>
    ''' Rebuilds rtoXapReportingDictionary from every HomeSeer device whose code is non-empty,
    ''' ordered by the DCSort key.
    ''' </summary>
    Private Sub xAPIni()
        Dim dtReporting As DataTable
        Dim dvReporting As DataView
        Dim drReporting As DataRow
        Dim dsReporting As DataSet
        Dim hsDevices As Dictionary(Of String, Device)
        Dim kvPairHSDevice As KeyValuePair(Of String, Device)
        Dim dtDummy As String
        Dim sDeviceCode As String

        Try
            rtoXapReportingDictionary.Clear()
            dsReporting = New DataSet("Sorter")
            dtReporting = dsReporting.Tables.Add("Items")
            With dtReporting.Columns
                .Add("HC", Type.GetType("System.String"))
                .Add("DC", Type.GetType("System.String"))
                .Add("DCSort", Type.GetType("System.String"))
                .Add("Name", Type.GetType("System.String"))
            End With

            hsDevices = hs.Devices
            With dtReporting
                For Each kvPairHSDevice In hsDevices
                    sDeviceCode = kvPairHSDevice.Key
                    If sDeviceCode <> "" Then
                        sDeviceCode = sDeviceCode.ToUpper
                        drReporting = dtReporting.NewRow()
                        drReporting("HC") = sDeviceCode.Substring(0, 1).ToUpper
                        drReporting("DC") = sDeviceCode
                        ' The part after the house code is left-padded with "0", and only its last
                        ' two characters are kept. So "A5" sorts as "A05", "A12" as "A12", and
                        ' "A123" as "A23".
                        dtDummy = "0" & sDeviceCode.Substring(1)
                        drReporting("DCSort") = sDeviceCode.Substring(0, 1) & dtDummy.Substring(dtDummy.Length - 2)
                        drReporting("Name") = kvPairHSDevice.Value.name
                        dtReporting.Rows.Add(drReporting)
                    End If
                Next

                dvReporting = dtReporting.DefaultView
                dvReporting.Sort = "DCSort"
                ' When a house code is set, devices with that code are added to the dictionary
                ' first, then all the others. Without a house code, every device is added in a
                ' single pass.
                If rtsHouseCode <> "" Then
                    ' Single quotes are doubled so that a quote in the house code cannot break the
                    ' RowFilter expression.
                    dvReporting.RowFilter = "HC='" & Replace(rtsHouseCode, "'", "''") & "'"
                    PopulateXapReportingDictionary(dvReporting)
                    dvReporting.Sort = "DCSort"
                    dvReporting.RowFilter = "HC<>'" & Replace(rtsHouseCode, "'", "''") & "'"
                End If
                PopulateXapReportingDictionary(dvReporting)
            End With
            dtReporting = Nothing
            hsDevices = Nothing

        Catch ex As Exception
            hsWritelogEx(Plugin_Name, "xAPIni HouseCode=" & rtsHouseCode, ex.Message)

        End Try

    End Sub

End Module
