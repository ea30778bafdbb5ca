''' <summary>
''' Answers device, settings and scheduling calls either from its own state when
''' rtbParentIsStandAlone is set, or by forwarding them to oHS. Devices live in DeviceDictionary,
''' which InitDevices fills from the tblDevice table or by copying host devices, and which the
''' device accessors read and update. INI files are cached per slot by FindIniFile, reloaded when
''' the file time moves forward, and written back only by FlushIniCache after SaveIniSetting marks
''' them. Commands flow from ExecX10 or ExecX10NoLog through CommonExecX10 to CanSendItNow. That
''' call either sends through SendItNow at once or queues an X10Command, which X10Timer_Tick later
''' drains one per interval under the shared X10Lock.
''' </summary>
Class branelorHomeseer
    ''' <summary>
    ''' Device cache keyed by code. In standalone mode it is the only device store; in host mode it
    ''' holds copies made by AddHSDevice and CopyDevice so status and last-change writes can be
    ''' mirrored. NewDevice and the host branch of InitDevices upper-case their keys, and every
    ''' getter and setter upper-cases the code before looking it up. Keys stored in another case by
    ''' the other adders are therefore not found by those lookups.
    ''' </summary>
    Private DeviceDictionary As Dictionary(Of String, Device)
    Private LogPath As String
    ''' <summary>
    ''' LastIniDate, LastIniFile, LastIniSave and LastIniObject are parallel arrays indexed by slot,
    ''' and FindIniFile grows all four together. One index gives a file's last seen timestamp, its
    ''' lower-cased name, its dirty flag and its IniTool.
    ''' </summary>
    Private LastIniDate() As Date
    Private LastIniFile() As String
    ''' <summary>
    ''' Set by SaveIniSetting and cleared by FlushIniCache after that slot's IniTool has been saved.
    ''' </summary>
    Private LastIniSave() As Boolean
    Private LastIniObject() As IniTool
    ''' <summary>
    ''' Highest slot index that the INI searches walk. It starts at 0 for the preloaded dalraTo.ini
    ''' slot.
    ''' </summary>
    Private LastIniUbound As Short
    ''' <summary>
    ''' sSunset and sSunrise hold the strings formatted by ComputeSunriseAndSunset; Sunset and
    ''' Sunrise return them in standalone mode.
    ''' </summary>
    Private sSunset As String
    Private sSunrise As String
    ''' <summary>
    ''' Written by SetLastVoiceCommand and returned by LastVoiceCommand only in standalone mode.
    ''' </summary>
    Private sLastVRCommand As String
    Private sIOMisc As String
    ''' <summary>
    ''' Last device index handed out in standalone mode. InitDevices sets it to the number of rows
    ''' it took, and NewDevice adds one before each use.
    ''' </summary>
    Private iMaxReference As Integer
    ''' <summary>
    ''' Declared WithEvents so its Elapsed event reaches X10Timer_Tick, which paces queued commands
    ''' at rtiX10CommandDelay intervals.
    ''' </summary>
    Private WithEvents X10Timer As Timers.Timer
    ''' <summary>
    ''' Shared, so every instance of the class serialises access to rtoX10Collection and the timer
    ''' on the same lock.
    ''' </summary>
    Private Shared ReadOnly X10Lock As New Object

    ''' <summary>
    ''' Passed as bWrite to FindIniFile. INI_READ lets a newer file on disk be reloaded into the
    ''' slot; INI_WRITE only records the newer date.
    ''' </summary>
    Private Const INI_READ As Boolean = False
    Private Const INI_WRITE As Boolean = True
    ' Inside this class DeviceStatus is the function below, so the enum is named in full.
    Private Const Sprinker_Status_ON As Short = GALVOLOR.DeviceStatus.ON_
    Private Const Sprinker_Status_OFF As Short = GALVOLOR.DeviceStatus.OFF_
    ''' <summary>
    ''' Also returned for a code missing from the dictionary in standalone mode, and when
    ''' DeviceStatus catches an exception.
    ''' </summary>
    Private Const St_Unknown As Short = GALVOLOR.DeviceStatus.DISABLED
    ''' <summary>
    ''' X10 interface option 2, commands go through the host.
    ''' </summary>
    Private Const TOTALCONTROL_X10 As Short = RTData.rtiX10_INTERFACE_HOMESEER
    ''' <summary>
    ''' Slot 0 is preloaded with dalraTo.ini, and LastIniUbound = 0 marks it as the only
    ''' slot. With iMaxReference at -1, the first NewDevice gets 0 when no rows are loaded. Only
    ''' standalone loads devices here.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Dim iState As Integer = 0
        Try
            iState = 30
            ' Each parallel INI array starts with exactly one slot, index 0.
            ReDim LastIniFile(0)
            iState = 40
            ReDim LastIniObject(0)
            iState = 50
            ReDim LastIniSave(0)
            iState = 60
            ReDim LastIniDate(0)
            iState = 70
            '
            iState = 80
            ' Stored in lower case because FindIniFile and ReLoadIniFile compare against the
            ' lower-cased requested name.
            LastIniFile(0) = "dalraTo.ini".ToLower
            iState = 90
            LastIniSave(0) = False
            iState = 100
            ' The IniTool is created but not loaded. LastIniDate(0) keeps the minimum Date value,
            ' so the first FindIniFile for dalraTo.ini sees any existing file as newer and loads
            ' it then.
            LastIniObject(0) = New IniTool
            iState = 110
            LastIniUbound = 0
            TraceMessage("Startup 351", False, False)
            iState = 120
            ' Asks xapGlobal.CreateFolders for the folder chain gDataPath, Data, dalraTo, x,
            ' joined with Slash.
            xapGlobal.CreateFolders(gDataPath & Slash & "Data" & Slash & _
                "dalraTo" & Slash & "x")
            iState = 130
            DeviceDictionary = New Dictionary(Of String, Device)
            iState = 140
            sLastVRCommand = ""
            iState = 150
            iMaxReference = -1
            TraceMessage("Startup 352", False, False)
            iState = 160
            ' In host mode the constructor leaves DeviceDictionary empty.
            If rtbParentIsStandAlone Then
                iState = 170
                InitDevices()
                iState = 180
            End If
            TraceMessage("Startup 353", False, False)
            ' The timer is created and stopped straight away, so Enabled is False. With an empty
            ' queue, CanSendItNow then lets the first command through immediately. The Interval is
            ' set only when a command starts it.
            X10Timer = New Timers.Timer
            X10Timer.Stop()
        Catch nError As Exception
            hsWritelogEx("dalraTo", "Class_Initialize", nError.Message)
        End Try
    End Sub
    Public Sub New()
        MyBase.New()
        ' The constructor delegates all set-up to Class_Initialize_Renamed.
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        ' Writes out every INI slot that still has pending changes, then drops the timer
        ' reference.
        FlushIniCache()
        X10Timer = Nothing
    End Sub
    ''' <summary>
    ''' Saves only the slots whose LastIniSave flag is set and clears each flag afterwards. Settings
    ''' written by SaveIniSetting reach disk only through this method.
    ''' </summary>
    Public Sub FlushIniCache()
        Dim i As Short
        Dim MyUbound As Short = LastIniUbound
        ' The bound is copied first, so the loop covers the slots that exist when the flush
        ' starts.
        For i = 0 To MyUbound
            If LastIniSave(i) Then
                LastIniObject(i).Save()
                LastIniSave(i) = False
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Closes and releases each IniTool, then resets LastIniUbound to 0 without resizing the
    ''' arrays. After this, searches look only at slot 0, whose object is now Nothing. New files are
    ''' appended from slot 1 again, over the old entries.
    ''' </summary>
    Public Sub CloseIniFiles()
        Dim i As Short
        Dim MyUbound As Short = LastIniUbound
        For i = 0 To MyUbound
            LastIniObject(i).Close()
            LastIniObject(i) = Nothing
        Next i
        LastIniUbound = 0
    End Sub
    ''' <summary>
    ''' Strips any folder from the name before the lookup. With a one-character Slash, "Config"
    ''' &amp; Slash &amp; "a.ini" makes InStrRev return 7, and the zero-based Substring(7) is
    ''' "a.ini". A name with no Slash gives 0 and is used whole.
    ''' </summary>
    Public Sub ReplaceIniFile(ByVal sIniFileName As String, ByVal sFileContents As String)
        Dim iSlash As Integer = InStrRev(sIniFileName, Slash)
        Dim iIniFile As Short = FindIniFile(sIniFileName.Substring(iSlash), INI_READ)
        ' FindIniFile returns a slot index or 0 and never a negative number, so this guard and the
        ' one in BackupIni pass in every case the code can produce.
        If iIniFile > -1 Then
            LastIniObject(iIniFile).ReplaceIniFile(sFileContents)
        End If
    End Sub
    Public Sub BackupIni(ByVal sIniFile As String)
        Dim iIniFile As Short = FindIniFile(sIniFile, INI_READ)
        If iIniFile > -1 Then
            ' The read-mode lookup reloads the slot first if the file on disk is newer, so Backup
            ' works from the current contents.
            LastIniObject(iIniFile).Backup()
        End If
    End Sub
    ''' <summary>
    ''' Runs only in standalone mode; in host mode Sunrise and Sunset ask oHS instead. The results
    ''' are for today's date, formatted with gTimeFormat, and stored for those two functions.
    ''' </summary>
    Public Sub ComputeSunriseAndSunset(ByVal Latitude As Double, ByVal Longitude As Double, _
            ByVal iGMTOffset As Short, ByVal bDST As Boolean)
        Dim tSunrise, tSunset As Date
        Dim iState As Integer
        Try
            iState = 20
            If rtbParentIsStandAlone Then
                iState = 30
                ' The GMT offset is passed negated, so the SunriseSunset routines receive the
                ' opposite sign of iGMTOffset.
                tSunrise = SunriseSunset.SunriseDay(Latitude, Longitude, Now.Year, Now.Month, Now.Day, -iGMTOffset, bDST)
                iState = 40
                tSunset = SunriseSunset.SunsetDay(Latitude, Longitude, Now.Year, Now.Month, Now.Day, -iGMTOffset, bDST)
                iState = 50
                sSunrise = tSunrise.ToString(gTimeFormat)
                iState = 60
                sSunset = tSunset.ToString(gTimeFormat)     '"hh:mm:ss tt")
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ComputeSunriseAndSunset", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fills DeviceDictionary. Standalone reads every tblDevice row through whichever provider is
    ''' configured; the four provider branches are identical and must be changed together. In host
    ''' mode, devices are copied from the host through AddHSDevice: zones, status devices, and
    ''' devices named in dalraTo.ini.
    ''' </summary>
    Public Sub InitDevices()
        Dim i, i2 As Integer
        Dim iDone(1) As String
        Dim DR As DataTable
        Dim sDC As String = ""
        Dim bEOF As Boolean = True
        Dim p1 As Integer
        Dim d As Device
        Dim iDevPtr As Short = 0
        Dim EXECstring As String
        Dim sLocation As String
        If rtbParentIsStandAlone Then
            Try
                ' Every column of every row is fetched, and the mapping below reads DC, Location,
                ' Name, Status, Value, LastChange and String by name.
                EXECstring = "Select * FROM tblDevice"
                ' UseSQLite, UseSQL and UseMySQL are checked in that order, and OleDb is used when
                ' none is set. The connection string is DBProvider followed by
                ' gTemperatureDatabase in each case.
                If UseSQLite Then
                    Using conn As New Mono.Data.Sqlite.SqliteConnection
                        Using cmdIn As New Mono.Data.Sqlite.SqliteCommand(EXECstring, conn)
                            conn.ConnectionString = DBProvider & gTemperatureDatabase
                            conn.Open()
                            Using RSData As Mono.Data.Sqlite.SqliteDataReader = cmdIn.ExecuteReader()
                                ' If a row throws, the error is logged with the last code read and
                                ' the outer loop calls Read again. Reading resumes after the bad
                                ' row, and bEOF turns False only once Read has returned False.
                                While bEOF
                                    Try
                                        While RSData.Read
                                            ' A DBNull DC cannot be assigned to a String, so such
                                            ' a row throws and is skipped by the retry loop above.
                                            sDC = RSData.Item("DC")
                                            ' Empty codes are ignored, and a code already in the
                                            ' dictionary keeps its first row; later duplicates are
                                            ' dropped without a log entry.
                                            If Not sDC = "" And Not DeviceDictionary.ContainsKey(sDC) Then
                                                d = New Device
                                                ' The counter rises before the Seasonal Control test
                                                ' below. A skipped Seasonal Control row therefore
                                                ' still uses up an index: rows A1, A2 (Seasonal
                                                ' Control) and A3 get 1, 2 and 3, and only A1 and A3
                                                ' are stored.
                                                iDevPtr = iDevPtr + 1
                                                With d
                                                    .DeviceCode = sDC
                                                    If IsDBEmpty(RSData, "Location") Then
                                                        .Location = ""
                                                    Else
                                                        .Location = RSData.Item("Location")
                                                    End If
                                                    ' The part after the first character is turned into
                                                    ' a zero-based index. "S12" gives Val("12") = 12,
                                                    ' then 11. A code such as "S" alone gives -1, which
                                                    ' passes the bound test below and then fails on
                                                    ' rtsStatusDevices(-1), so that row is logged and
                                                    ' skipped.
                                                    Dim deviceIndex As Short = CShort(Val(sDC.Substring(1))) - 1
                                                    If sDC.Substring(0, 1) = "S" _
                                                    And deviceIndex <= rtsStatusDevices.Length - 1 Then
                                                        ' S codes with indices 45 to 53 (S46 to S54) take
                                                        ' their name from the table's Name column. Other S
                                                        ' codes within the rtsStatusDevices range take the
                                                        ' fixed name from that array. For example, "S3"
                                                        ' reads rtsStatusDevices(2), while "S47" reads Name.
                                                        If deviceIndex < 45 Or deviceIndex > 53 Then
                                                            .name = Trim(rtsStatusDevices(deviceIndex))
                                                        Else
                                                            If IsDBEmpty(RSData, "Name") Then
                                                                .name = ""
                                                            Else
                                                                .name = Trim(RSData.Item("Name"))
                                                            End If
                                                        End If
                                                    Else
                                                        If IsDBEmpty(RSData, "Name") Then
                                                            .name = ""
                                                        Else
                                                            .name = Trim(RSData.Item("Name"))
                                                        End If
                                                    End If
                                                    ' Null columns fall back to status 3, value 0 and
                                                    ' the current time.
                                                    .DeviceStatus = CType(IntegerNotNull(RSData, "Status", 3), Short)
                                                    .DeviceValue = CInt(IntegerNotNull(RSData, "Value", 0))
                                                    .DeviceLastChange = DateNotNull(RSData, "LastChange", Now)
                                                    If IsDBEmpty(RSData, "String") Then
                                                        .DeviceString = ""
                                                    Else
                                                        .DeviceString = RSData.Item("String")
                                                    End If
                                                    .Interface = "dalraTo"
                                                    .index = iDevPtr
                                                    ' A row named exactly Seasonal Control after
                                                    ' trimming is built but never stored.
                                                    If .name <> "Seasonal Control" Then DeviceDictionary.Add(sDC, d)
                                                End With
                                            End If
                                        End While
                                        ' Both the end flag and iMaxReference are set only after
                                        ' Read reports no more rows. iMaxReference ends up equal
                                        ' to the number of new, non-empty codes, including any
                                        ' Seasonal Control rows.
                                        bEOF = False
                                        iMaxReference = iDevPtr
                                    Catch nError2 As Exception
                                        hsWritelogEx("dalraTo", "hs InitDevices " & sDC, nError2.Message)
                                    End Try
                                End While
                            End Using
                        End Using
                    End Using

                ElseIf UseSQL Then
                    ' Same row mapping and retry loop as the SQLite branch, through SqlClient.
                    Using conn As New SqlClient.SqlConnection
                        Using cmdIn As New SqlClient.SqlCommand(EXECstring, conn)
                            conn.ConnectionString = DBProvider & gTemperatureDatabase
                            conn.Open()
                            Using RSData As SqlClient.SqlDataReader = cmdIn.ExecuteReader()
                                While bEOF
                                    Try
                                        While RSData.Read
                                            sDC = RSData.Item("DC")
                                            If Not sDC = "" And Not DeviceDictionary.ContainsKey(sDC) Then
                                                d = New Device
                                                iDevPtr = iDevPtr + 1
                                                With d
                                                    .DeviceCode = sDC
                                                    If IsDBEmpty(RSData, "Location") Then
                                                        .Location = ""
                                                    Else
                                                        .Location = RSData.Item("Location")
                                                    End If
                                                    Dim deviceIndex As Short = CShort(Val(sDC.Substring(1))) - 1
                                                    If sDC.Substring(0, 1) = "S" _
                                                    And deviceIndex <= rtsStatusDevices.Length - 1 Then
                                                        If deviceIndex < 45 Or deviceIndex > 53 Then
                                                            .name = Trim(rtsStatusDevices(deviceIndex))
                                                        Else
                                                            If IsDBEmpty(RSData, "Name") Then
                                                                .name = ""
                                                            Else
                                                                .name = Trim(RSData.Item("Name"))
                                                            End If
                                                        End If
                                                    Else
                                                        If IsDBEmpty(RSData, "Name") Then
                                                            .name = ""
                                                        Else
                                                            .name = Trim(RSData.Item("Name"))
                                                        End If
                                                    End If
                                                    .DeviceStatus = CType(IntegerNotNull(RSData, "Status", 3), Short)
                                                    .DeviceValue = CInt(IntegerNotNull(RSData, "Value", 0))
                                                    .DeviceLastChange = DateNotNull(RSData, "LastChange", Now)
                                                    If IsDBEmpty(RSData, "String") Then
                                                        .DeviceString = ""
                                                    Else
                                                        .DeviceString = RSData.Item("String")
                                                    End If
                                                    .Interface = "dalraTo"
                                                    .index = iDevPtr
                                                    If .name <> "Seasonal Control" Then DeviceDictionary.Add(sDC, d)
                                                End With
                                            End If
                                        End While
                                        bEOF = False
                                        iMaxReference = iDevPtr
                                    Catch nError2 As Exception
                                        hsWritelogEx("dalraTo", "hs InitDevices " & sDC, nError2.Message)
                                    End Try
                                End While
                            End Using
                        End Using
                    End Using
                ElseIf UseMySQL Then
                    ' Same row mapping and retry loop as the SQLite branch, through the MySql
                    ' client.
                    Using conn As New MySql.Data.MySqlClient.MySqlConnection
                        Using cmdIn As New MySql.Data.MySqlClient.MySqlCommand(EXECstring, conn)
                            conn.ConnectionString = DBProvider & gTemperatureDatabase
                            conn.Open()
                            Using RSData As MySql.Data.MySqlClient.MySqlDataReader = cmdIn.ExecuteReader()
                                While bEOF
                                    Try
                                        While RSData.Read
                                            sDC = RSData.Item("DC")
                                            If Not sDC = "" And Not DeviceDictionary.ContainsKey(sDC) Then
                                                d = New Device
                                                iDevPtr = iDevPtr + 1
                                                With d
                                                    .DeviceCode = sDC
                                                    If IsDBEmpty(RSData, "Location") Then
                                                        .Location = ""
                                                    Else
                                                        .Location = RSData.Item("Location")
                                                    End If
                                                    Dim deviceIndex As Short = CShort(Val(sDC.Substring(1))) - 1
                                                    If sDC.Substring(0, 1) = "S" _
                                                    And deviceIndex <= rtsStatusDevices.Length - 1 Then
                                                        If deviceIndex < 45 Or deviceIndex > 53 Then
                                                            .name = Trim(rtsStatusDevices(deviceIndex))
                                                        Else
                                                            If IsDBEmpty(RSData, "Name") Then
                                                                .name = ""
                                                            Else
                                                                .name = Trim(RSData.Item("Name"))
                                                            End If
                                                        End If
                                                    Else
                                                        If IsDBEmpty(RSData, "Name") Then
                                                            .name = ""
                                                        Else
                                                            .name = Trim(RSData.Item("Name"))
                                                        End If
                                                    End If
                                                    .DeviceStatus = CType(IntegerNotNull(RSData, "Status", 3), Short)
                                                    .DeviceValue = CInt(IntegerNotNull(RSData, "Value", 0))
                                                    .DeviceLastChange = DateNotNull(RSData, "LastChange", Now)
                                                    If IsDBEmpty(RSData, "String") Then
                                                        .DeviceString = ""
                                                    Else
                                                        .DeviceString = RSData.Item("String")
                                                    End If
                                                    .Interface = "dalraTo"
                                                    .index = iDevPtr
                                                    If .name <> "Seasonal Control" Then DeviceDictionary.Add(sDC, d)
                                                End With
                                            End If
                                        End While
                                        bEOF = False
                                        iMaxReference = iDevPtr
                                    Catch nError2 As Exception
                                        hsWritelogEx("dalraTo", "hs InitDevices " & sDC, nError2.Message)
                                    End Try
                                End While
                            End Using
                        End Using
                    End Using
                Else

                    ' Fallback provider used when none of the three flags is set; the row mapping
                    ' is the same as the other branches.
                    Using conn As New OleDb.OleDbConnection
                        Using cmdIn As New OleDb.OleDbCommand(EXECstring, conn)
                            conn.ConnectionString = DBProvider & gTemperatureDatabase
                            conn.Open()
                            Using RSData As OleDb.OleDbDataReader = cmdIn.ExecuteReader()
                                While bEOF
                                    Try
                                        While RSData.Read
                                            sDC = RSData.Item("DC")
                                            If Not sDC = "" And Not DeviceDictionary.ContainsKey(sDC) Then
                                                d = New Device
                                                iDevPtr = iDevPtr + 1
                                                With d
                                                    .DeviceCode = sDC
                                                    If IsDBEmpty(RSData, "Location") Then
                                                        .Location = ""
                                                    Else
                                                        .Location = RSData.Item("Location")
                                                    End If
                                                    Dim deviceIndex As Short = CShort(Val(sDC.Substring(1))) - 1
                                                    If sDC.Substring(0, 1) = "S" _
                                                    And deviceIndex <= rtsStatusDevices.Length - 1 Then
                                                        If deviceIndex < 45 Or deviceIndex > 53 Then
                                                            .name = Trim(rtsStatusDevices(deviceIndex))
                                                        Else
                                                            If IsDBEmpty(RSData, "Name") Then
                                                                .name = ""
                                                            Else
                                                                .name = Trim(RSData.Item("Name"))
                                                            End If
                                                        End If
                                                    Else
                                                        If IsDBEmpty(RSData, "Name") Then
                                                            .name = ""
                                                        Else
                                                            .name = Trim(RSData.Item("Name"))
                                                        End If
                                                    End If
                                                    .DeviceStatus = CType(IntegerNotNull(RSData, "Status", 3), Short)
                                                    .DeviceValue = CInt(IntegerNotNull(RSData, "Value", 0))
                                                    .DeviceLastChange = DateNotNull(RSData, "LastChange", Now)
                                                    If IsDBEmpty(RSData, "String") Then
                                                        .DeviceString = ""
                                                    Else
                                                        .DeviceString = RSData.Item("String")
                                                    End If
                                                    .Interface = "dalraTo"
                                                    .index = iDevPtr
                                                    If .name <> "Seasonal Control" Then DeviceDictionary.Add(sDC, d)
                                                End With
                                            End If
                                        End While
                                        bEOF = False
                                        iMaxReference = iDevPtr
                                    Catch nError2 As Exception
                                        hsWritelogEx("dalraTo", "hs InitDevices " & sDC, nError2.Message)
                                    End Try
                                End While
                            End Using
                        End Using
                    End Using
                End If
            Catch nError2 As Exception
                ' Catches failures outside the row loop, such as opening the connection, and
                ' leaves whatever rows were already added.
                hsWritelogEx("dalraTo", "hs InitDevices " & sDC, nError2.Message)
            End Try
        Else
            Try
                ' Host mode: each sprinkler zone row is upper-cased and copied from the host, and
                ' a replacement device is created for any code the host does not know.
                DR = ReadSprinklerZones()
                If Not DR Is Nothing Then
                    For Each DBRow As DataRow In DR.Rows
                        Try
                            sDC = DBRow.Item("DC")
                            If sDC <> "" Then sDC = sDC.ToUpper
                            sLocation = DBRow.Item("Location")
                            ' A zone with an empty Location is labelled "Imported Device " plus
                            ' its code, for example "Imported Device A3".
                            If sLocation = "" Then sLocation = "Imported Device " & sDC
                            ' When DeviceExists finds nothing, Common.UseNextVirtualDevice is
                            ' called with the first letter and the numeric rest of the code. Its
                            ' result replaces sDC. An empty code also returns -1 here but skips
                            ' the call and stays empty.
                            If AddHSDevice(sDC) = -1 Then
                                'Device does not exist
                                If sDC <> "" Then sDC = Common.UseNextVirtualDevice(sDC.Substring(0, 1), "Rain8", _
                                    sLocation, CShort(Val(sDC.Substring(1))), 99, "Rain8")
                            End If
                            ' Adds the device just created. When the first call already found the
                            ' device, this second call finds it in the dictionary and adds
                            ' nothing.
                            AddHSDevice(sDC)
                        Catch
                        End Try
                    Next
                End If
                ' Copies one status device per rtsStatusDevices entry, numbered from 1, plus
                ' number 95. With rtsHouseCode "q" and three entries, the codes are "Q1", "Q2",
                ' "Q3" and "Q95".
                If rtsHouseCode <> "" Then
                    For i = 0 To rtsStatusDevices.Length - 1
                        Try
                            AddHSDevice(rtsHouseCode.ToUpper & i + 1)
                        Catch
                        End Try
                    Next
                    AddHSDevice(rtsHouseCode.ToUpper & 95)
                End If
                '
                AddHSDevice(Replace(GetIniSetting("Homeseer Devices", "ValveProtectDevice", "", "dalraTo.ini"), Chr(34), ""))
                AddHSDevice(Replace(GetIniSetting("DONTS", "DontVirtualDevice", "", "dalraTo.ini"), Chr(34), ""))
                ' The pump and fertiliser dictionaries are replaced with empty ones each time the
                ' host branch runs.
                rtoPumpDictionary = New Dictionary(Of String, List(Of Short))
                rtoFertDictionary = New Dictionary(Of String, List(Of Short))
                ' Reads MeasuredDevice0 through MeasuredDevice7 from the AREA group.
                For i = 0 To 7
                    AddHSDevice(Replace(GetIniSetting("AREA", "MeasuredDevice" & CStr(i), "", "dalraTo.ini"), Chr(34), ""))
                Next
            Catch nError2 As Exception
                hsWritelogEx("dalraTo", "hs InitDevices " & sDC, nError2.Message)
            End Try
        End If
        d = Nothing
        DR = Nothing
    End Sub
    ''' <summary>
    ''' Adds one soil-sensor device per zone that has a ZoneSoilSensorID set in the AREA group, and
    ''' does nothing unless rtbZoneMoistureSensorsUsed is True. A failure stops the loop and is
    ''' logged with the zone and ID reached.
    ''' </summary>
    Public Sub AddZoneMoistureSensorDevices()
        Dim iState As Integer
        Dim ID As String = ""
        Dim i20 As Short = 0
        Try
            If rtbZoneMoistureSensorsUsed Then
                For i20 = 0 To rtiZoneUbound
                    iState = 132
                    ID = Replace(GlobalData.hs.GetIniSetting("AREA", "ZoneSoilSensorID" & CStr(i20), "", "dalraTo.ini"), Chr(34), "")
                    ' Zones are zero-based but device numbers are one-based: zone 0 with an ID
                    ' gives rtsHouseCode2 & 1.
                    If ID <> "" Then AddHSDevice(rtsHouseCode2 & i20 + 1)
                Next
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddZoneMoistureSensorDevices , Zone=" & i20 & ", ID=" & ID, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a device entry directly, with location Rain8, status 3, value 0 and the caller's
    ''' index, without consulting the database or host.
    ''' </summary>
    Private Sub AddSpecialDevice(ByVal sDC As String, ByVal sName As String, ByVal index As Short)
        Dim d As New Device
        Dim iState As Integer
        Try
            iState = 20
            With d
                iState = 30
                .DeviceCode = sDC
                iState = 40
                .Interface = "dalraTo"
                iState = 50
                .Location = "Rain8"
                iState = 60
                .name = Trim(sName)
                iState = 70
                .DeviceStatus = 3 'St_Off
                iState = 80
                .DeviceValue = 0
                iState = 90
                .DeviceLastChange = Now
                iState = 100
                .index = index
                iState = 110
                .DeviceString = ""
                iState = 120
            End With
            iState = 130
            ' Dictionary.Add throws on a code already present; the catch logs it and the existing
            ' entry is kept.
            DeviceDictionary.Add(sDC, d)
            d = Nothing
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddSpecialDevice " & sDC, ex.Message)
            d = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the cached status from DeviceStatus. In HS2/HS3 mode DeviceStatus may already have
    ''' written the mapped value into the same entry.
    ''' </summary>
    Public Sub InitDeviceStatus(ByVal sDC As String)
        If DeviceDictionary.ContainsKey(sDC) Then DeviceDictionary(sDC).DeviceStatus = DeviceStatus(sDC)
    End Sub
    ''' <summary>
    ''' Returns the DeviceExists result for the code: the standalone index or host reference, or -1
    ''' when unknown or empty. It also copies the device into DeviceDictionary when it is known and
    ''' not yet cached. Calling it again for a cached code returns the reference without adding
    ''' anything.
    ''' </summary>
    Public Function AddHSDevice(ByVal sDC As String) As Integer
        Dim d As Device
        Dim o As Object
        Dim iDevice As Integer
        Dim iResult As Integer = -1
        Dim iState As Integer
        Try
            iState = 30
            If sDC <> "" Then
                iState = 40
                iDevice = DeviceExists(sDC)
                iState = 50
                ' The result is taken here, before iDevice is overwritten with the reference read
                ' from the device object.
                iResult = iDevice
                If iDevice > -1 And Not DeviceDictionary.ContainsKey(sDC) Then
                    iState = 70
                    ' On HS3 the fields come through oHS accessor calls. Otherwise Location, name
                    ' and ref are read by late binding on the returned Object.
                    o = GetDevice(iDevice)
                    iState = 80
                    d = New Device
                    iState = 90
                    With d
                        iState = 100
                        .DeviceCode = sDC
                        iState = 110
                        .Interface = "dalraTo"
                        If HS3 Then
                            iState = 121
                            .Location = oHS.Device_Location(o)
                            .name = oHS.Device_Name(o)
                            iDevice = oHS.Device_Ref(o)
                        Else
                            iState = 120
                            .Location = o.Location
                            iState = 130
                            .name = Trim(o.name)
                            iState = 140
                            iDevice = o.ref
                        End If
                        iState = 161
                        '20120105 temporary fix for not having DeviceValue in HS2.
                        .DeviceValue = oHS.DeviceValue(sDC)
                        iState = 150
                        ' Value, status, string and last change are read through oHS by code, not
                        ' from the device object.
                        .DeviceStatus = oHS.DeviceStatus(sDC)
                        iState = 170
                        .DeviceString = oHS.DeviceString(sDC)
                        iState = 180
                        .DeviceLastChange = oHS.DeviceLastChange(sDC)
                        iState = 190
                        ' In this path the cached index is the device's reference, not a local
                        ' counter.
                        .index = iDevice
                        iState = 200
                    End With
                    iState = 210
                    DeviceDictionary.Add(sDC, d)
                    iState = 220
                End If
                iState = 230
            End If
            ' The function's result comes from DeviceExists even when nothing new was added.
            AddHSDevice = iResult
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddHSDevice " & sDC, ex.Message)
            AddHSDevice = -1
        End Try
    End Function

    ''' <summary>
    ''' Adds a dictionary entry straight from a host device object. The key is built from that
    ''' object (Device_Code on HS3, HC &amp; DC otherwise) and used without upper-casing.
    ''' </summary>
    Public Sub CopyDevice(ByVal hsDev As Object)
        Dim iRef As Integer
        Dim sDC As String = ""
        Dim iStatus As Integer = -1
        Dim iState As Integer
        Try
            iState = 80
            Dim d As New Device
            iState = 90
            With d
                If HS3 Then
                    iState = 121
                    .Location = oHS.Device_Location(hsDev)
                    .name = oHS.Device_Name(hsDev)
                    iRef = oHS.Device_Ref(hsDev)
                    .Interface = oHS.Device_Interface(hsDev)
                    sDC = oHS.Device_Code(hsDev) 'DeviceCode (Unique to HS3?)
                Else
                    iState = 120
                    .Location = hsDev.Location
                    iState = 130
                    .name = Trim(hsDev.name)
                    iState = 140
                    iRef = hsDev.ref(Nothing)
                    .Interface = hsDev.Interface
                    sDC = hsDev.HC & hsDev.DC
                End If
                .DeviceCode = sDC
                iState = 161
                '20120105 temporary fix for not having DeviceValue in HS2.
                .DeviceValue = oHS.DeviceValue(sDC)
                iState = 150
                .DeviceStatus = oHS.DeviceStatus(sDC)
                iState = 170
                .DeviceString = oHS.DeviceString(sDC)
                iState = 180
                .DeviceLastChange = oHS.DeviceLastChange(sDC)
                iState = 190
                ' The index is taken from hsDev.ref(Nothing) on both branches, so the HS3 branch
                ' also relies on that late-bound member.
                .index = hsDev.ref(Nothing)
                iState = 200
            End With
            iState = 210
            ' A code that is already cached makes Add throw; the exception is logged and the
            ' existing entry is kept.
            DeviceDictionary.Add(sDC, d)

        Catch ex As Exception
            hsWritelogEx("dalraTo", "CopyDevice " & sDC, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Standalone only: each cached device is handed to SaveDeviceToDB by its key. The first
    ''' exception ends the loop, so the remaining devices are not saved on that call.
    ''' </summary>
    Public Sub SaveDevices()
        Dim x As KeyValuePair(Of String, Device)
        Dim iState As Integer
        Try
            iState = 20
            If rtbParentIsStandAlone Then
                iState = 50
                For Each x In DeviceDictionary
                    iState = 60
                    SaveDeviceToDB(x.Key)
                    iState = 70
                Next
                iState = 80
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SaveDevices", ex.Message)
        End Try
    End Sub
    Public Sub Writelog(ByVal s1 As String, ByVal s2 As String)
        Dim sError As String
        Dim iState As Integer
        Try
            iState = 20
            ' A pending legacy VB error is folded into the message as " Line ", Erl() and
            ' Err.Description, then cleared so it is not reported twice.
            If Err.Number Then
                iState = 30
                sError = " Line " & Erl() & " " & Err.Description
                iState = 40
                Err.Clear()
                iState = 50
            Else
                iState = 60
                sError = ""
                iState = 70
            End If
            iState = 80
            If rtbXapWritelog Then
                iState = 90
                ' The xAP body is a list of name/value pairs, with Chr(1) between a name and its
                ' value and Chr(0) between pairs: Time, Type and Data, with any error text
                ' appended to Data.
                xapGlobal.SendXapBuffered("", "Homeseer.Event", "Event.Log", _
                "Time" & Chr(1) & Now() & Chr(0) & "Type" & Chr(1) & s1 & Chr(0) & _
                "Data" & Chr(1) & s2 & sError, "", "")
                iState = 100
            End If
            iState = 110
            If Not rtbParentIsStandAlone Then

                ' In host mode the message is also written to oHS's log when that object exists.
                If Not oHS Is Nothing Then
                    iState = 120
                    oHS.WriteLog(s1, s2)
                End If
                iState = 130
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Forces a reload of an already cached INI file regardless of its timestamp, and does nothing
    ''' if no slot holds that name. LastIniDate is not updated. There is no separate case for
    ''' dalraTo_License.ini here, so it resolves under gPrimaryPath or gDataPath like any other
    ''' file.
    ''' </summary>
    Public Sub ReLoadIniFile(ByVal sIniFile As String)
        Dim iState As Integer
        Try
            Dim i As Short
            iState = 20
            Dim sIniFileLower As String = sIniFile.ToLower
            Dim MyUbound As Short
            Dim sPath As String
            iState = 30
            If gPrimaryPath <> "" And sIniFile <> "branelorXap.ini" Then
                iState = 40
                sPath = gPrimaryPath & Slash & "Config" & Slash & sIniFile
                iState = 50
            Else
                iState = 60
                sPath = gDataPath & Slash & "Config" & Slash & sIniFile
                iState = 70
            End If
            iState = 80
            MyUbound = LastIniUbound
            For i = 0 To MyUbound
                iState = 90
                ' Names are compared in lower case; the first matching slot is reloaded and the
                ' search stops.
                If LastIniFile(i) = sIniFileLower Then
                    iState = 100
                    LastIniObject(i).Load(sPath)
                    iState = 110
                    Exit For
                End If
                iState = 130
            Next i
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ReLoadIniFile", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the slot holding the named file, creating and loading one on first use. A read
    ''' request reloads the slot when the file's time on disk is later than the time recorded for
    ''' it. The lookup is by lower-cased name, so "DalraTo.INI" and "dalrato.ini" share one slot.
    ''' </summary>
    Private Function FindIniFile(ByVal sIniFile As String, ByVal bWrite As Boolean) As Short
        Dim iState As Integer
        Dim sPath As String = ""
        Dim dDate As Date
        Dim index, i As Short
        Dim sIniFileLower As String
        Try
            sIniFileLower = sIniFile.ToLower
            ' The license file comes from the host folder, and branelorXap.ini always from the
            ' data folder. Everything else comes from gPrimaryPath when it is set. These tests
            ' compare the name as given, case-sensitively.
            If sIniFile = "dalraTo_License.ini" Then
                sPath = gHomeseerPath & Slash & "Config" & Slash & sIniFile
            ElseIf gPrimaryPath <> "" And sIniFile <> "branelorXap.ini" Then
                sPath = gPrimaryPath & Slash & "Config" & Slash & sIniFile
            Else
                sPath = gDataPath & Slash & "Config" & Slash & sIniFile
            End If
            ' The slot search runs whether or not the file exists yet. Otherwise a new slot is
            ' appended and loaded from that path.
                iState = 110
                For i = 0 To LastIniUbound
                    iState = 120
                    If LastIniFile(i) = sIniFileLower Then
                        iState = 130
                        ' If the file is missing, the recorded date is reused, so the comparison
                        ' below is false and the slot keeps its in-memory contents.
                        If System.IO.File.Exists(sPath) Then dDate = FileDateTime(sPath) Else dDate = LastIniDate(i)
                        iState = 140
                        ' Example: the slot was recorded at 10:00 and the file now shows 10:05. A
                        ' read updates the date and reloads; a write updates the date only.
                        If dDate > LastIniDate(i) Then
                            iState = 150
                            LastIniDate(i) = dDate
                            iState = 160
                            ' With bWrite the newer date is recorded but the object is not
                            ' reloaded, so pending in-memory writes are not replaced. A later read
                            ' then sees no newer date and does not reload either.
                            If Not bWrite Then
                                iState = 170
                                LastIniObject(i).Load(sPath)
                                iState = 180
                            End If
                            iState = 190
                        End If
                        iState = 200
                        index = i
                        GoTo GotIt
                    End If
                    iState = 230
                Next i
            iState = 240
            ' No slot matched: all four arrays grow by one and keep their contents, and the new
            ' slot is filled below.
            LastIniUbound = LastIniUbound + 1
            iState = 250
            ReDim Preserve LastIniDate(LastIniUbound)
            iState = 260
            ReDim Preserve LastIniFile(LastIniUbound)
            iState = 270
            ReDim Preserve LastIniObject(LastIniUbound)
            iState = 280
            ReDim Preserve LastIniSave(LastIniUbound)
            iState = 290
            LastIniSave(LastIniUbound) = False
            iState = 320
            LastIniObject(LastIniUbound) = New IniTool
            iState = 330
            ' The new IniTool is loaded from the resolved path whether or not the file exists yet.
            LastIniObject(LastIniUbound).Load(sPath)
            iState = 300
            ' A missing file leaves the new slot's date at the minimum value, so once the file
            ' appears, the next read sees it as newer and loads it.
            If System.IO.File.Exists(sPath) Then LastIniDate(LastIniUbound) = FileDateTime(sPath)
            iState = 310
            LastIniFile(LastIniUbound) = sIniFileLower
            iState = 340
            index = LastIniUbound
GotIt:
            FindIniFile = index
        Catch ex As Exception
            hsWritelogEx("dalraTo", "FindIniFile " & sPath, ex.Message)
            ' On any exception the function returns 0, so the caller goes on to read or write slot
            ' 0, the dalraTo.ini slot.
            FindIniFile = 0
        End Try
    End Function
    ''' <summary>
    ''' Reads one key through the cached slot, which is loaded or refreshed first. The file defaults
    ''' to dalraTo.ini and the fallback value to "". An exception returns "" and is logged without
    ''' its message.
    ''' </summary>
    Public Function GetIniSetting(ByVal Group As String, ByVal Key As String, _
                Optional ByVal Default_Renamed As String = "", Optional ByVal sFile As String = "dalraTo.ini") As String
        Dim iIniFile As Short
        Dim iState As Integer
        Try
            iState = 60
            iIniFile = FindIniFile(sFile, INI_READ)
            iState = 80
            GetIniSetting = LastIniObject(iIniFile).Read(Group, Key, Default_Renamed)
        Catch ex As Exception
            hsWritelog("dalraTo", "GetIniSetting ")
            GetIniSetting = ""
        End Try
    End Function
    ''' <summary>
    ''' Writes into the cached IniTool only and marks the slot dirty. The value reaches disk when
    ''' FlushIniCache runs.
    ''' </summary>
    Public Sub SaveIniSetting(ByVal Group As String, ByVal Key As String, _
                ByVal Value As String, ByVal sFile As String)
        Dim iIniFile As Short
        Dim iState As Integer
        Try
            iState = 80
            iIniFile = FindIniFile(sFile, INI_WRITE)
            iState = 90
            LastIniObject(iIniFile).WriteKey(Group, Key, Value)
            iState = 100
            LastIniSave(iIniFile) = True
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SaveIniSetting", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a group as key=value pairs separated by Chr(0). Keys A and B with values 1 and 2
    ''' give "A=1" &amp; Chr(0) &amp; "B=2". A group with no keys, or any failure, gives "".
    ''' </summary>
    Public Function GetINISection(ByVal Group As String, ByVal sFile As String) As String
        Dim iState As Integer
        Try
            Dim Keys() As String
            Dim iIniFile As Short
            Dim i As Integer
            Dim s As String
            Dim Answer As String
            iState = 80
            iIniFile = FindIniFile(sFile, INI_READ)
            ' A slot can hold Nothing, for example after CloseIniFiles; that case returns ""
            ' before any read.
            If LastIniObject(iIniFile) Is Nothing Then
                GetINISection = ""
                Exit Function
            End If
            iState = 90
            Keys = LastIniObject(iIniFile).Keys(Group)
            If Keys Is Nothing Then
                GetINISection = ""
                Exit Function
            End If
            Using MyFast As New FastString
                iState = 100
                With MyFast
                    iState = 110
                    For i = 0 To Keys.Length - 1
                        iState = 120
                        s = LastIniObject(iIniFile).Read(Group, Keys(i), "")
                        iState = 130
                        .Add(Chr(0))
                        iState = 140
                        .Add(Keys(i))
                        iState = 150
                        .Add("=")
                        iState = 160
                        .Add(s)
                        iState = 170
                    Next i
                    iState = 180
                    ' Every pair is written with a leading Chr(0), so the first character is
                    ' dropped to leave separators only between pairs.
                    Answer = .Value.Substring(1)
                    .Dispose()
                    iState = 190
                End With
            End Using
            GetINISection = Answer
        Catch ex As Exception
            hsWritelogEx("dalraTo", "GetINISection " & Group, ex.Message)
            GetINISection = ""
        End Try
    End Function
    ''' <summary>
    ''' Removes the group from the cached IniTool only. This method does not set the slot's save
    ''' flag, so FlushIniCache writes the removal only if the slot is marked by another write.
    ''' </summary>
    Public Sub ClearINISection(ByVal Group As String, ByVal sFile As String)
        Dim iState As Integer
        Try
            iState = 80
            LastIniObject(FindIniFile(sFile, INI_READ)).RemoveSection(Group)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ClearINISection", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a device reference or -1. Standalone mode answers from the dictionary index of the
    ''' upper-cased code. In host mode the original casing is passed to DeviceExistsCode on HS3,
    ''' DeviceExistsRef on HS2, and DeviceExists otherwise. An empty code or an exception gives -1.
    ''' </summary>
    Public Function DeviceExists(ByVal sDevice As String) As Integer
        Dim iState As Integer
        Dim sDC As String
        Try
            If sDevice = "" Then
                DeviceExists = -1
                Exit Function
            End If
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    DeviceExists = DeviceDictionary(sDC).index
                    Exit Function
                End If
                iState = 70
                DeviceExists = -1
                Exit Function
            ElseIf HS3 Then
                Return oHS.DeviceExistsCode(sDevice)
            ElseIf HS2 Then
                iState = 110
                Return oHS.DeviceExistsRef(sDevice)
            End If
            iState = 130
            Return oHS.DeviceExists(sDevice)
        Catch ex As Exception
            hsWritelog("dalraTo", "DeviceExists " & sDevice)
            DeviceExists = -1
        End Try
    End Function
    ''' <summary>
    ''' GetAppPath, GetHSPath and GetDBPath all return the same value, gHomeseerPath.
    ''' </summary>
    Public ReadOnly Property GetAppPath() As String
        Get
            GetAppPath = gHomeseerPath
        End Get
    End Property
    Public ReadOnly Property GetHSPath() As String
        Get
            GetHSPath = gHomeseerPath
        End Get
    End Property
    Public ReadOnly Property GetDBPath() As String
        Get
            GetDBPath = gHomeseerPath
        End Get
    End Property
    ''' <summary>
    ''' Returns the class's own dictionary, not a copy, so callers that add or remove entries change
    ''' the state every accessor here uses.
    ''' </summary>
    Public ReadOnly Property Devices() As Dictionary(Of String, Device)
        Get
            Devices = DeviceDictionary
        End Get
    End Property
    ''' <summary>
    ''' Creates a device, or returns the reference of one already cached. The key is the upper-cased
    ''' code, and the new index comes from iMaxReference.
    ''' </summary>
    Public Function NewDevice(ByVal sDeviceName As String, Optional ByVal sDC As String = "") As Integer
        Dim iState As Integer
        Dim nError As Exception
        Dim d As Device
        Try
            iState = 20
            d = New Device
            iState = 30
            With d
                iState = 40
                .name = Trim(sDeviceName)
                iState = 50
                ' The counter rises on every call, even when the code turns out to be cached
                ' already. With iMaxReference at 5 and A1 present, NewDevice("x", "A1") leaves it
                ' at 6 and returns A1's index.
                iMaxReference = iMaxReference + 1
                iState = 60
                .index = iMaxReference

                If sDC = "" Then
                    .HC = ""
                    .DC = ""
                Else
                    iState = 70
                    ' The code is split after its first character: "a12" gives HC "A" and DC "12",
                    ' and the dictionary key is "A12".
                    .HC = sDC.Substring(0, 1).ToUpper
                    iState = 80
                    .DC = sDC.Substring(1)
                End If
                iState = 90
            End With
            iState = 100
            ' Stored only when a code was given and it is not yet a key.
            If Not (sDC = "" OrElse DeviceDictionary.ContainsKey(sDC.ToUpper)) Then
                iState = 110
                DeviceDictionary.Add(sDC.ToUpper, d)
                iState = 120
                If rtbParentIsStandAlone Then
                    iState = 130
                    Return iMaxReference
                Else
                    iState = 150
                    If HS2 Or HS3 Then
                        iState = 160
                        ' In host mode the local entry is added, but the returned value is
                        ' whatever oHS gives for the new device, not iMaxReference.
                        Return oHS.NewDeviceRef(sDeviceName)
                    Else
                        iState = 180
                        Return oHS.NewDevice(sDeviceName)
                    End If
                End If
            End If
            ' The code is already cached. Standalone mode scans for the key, ignoring case, and
            ' returns its index, or -1 if no key matches.
            If Not sDC = "" Then
                'Device is already in the dictionary
                'Return its reference
                iState = 220
                If rtbParentIsStandAlone Then
                    iState = 240
                    For Each x In DeviceDictionary
                        iState = 250
                        If x.Key.ToUpper = sDC.ToUpper Then
                            iState = 260
                            Return x.Value.index
                        End If
                        iState = 290
                    Next
                    Return -1
                Else
                    iState = 310
                    If HS2 Or HS3 Then
                        iState = 320
                        Return oHS.NewDeviceRef(sDeviceName)
                    End If
                    iState = 340
                    Return oHS.NewDevice(sDeviceName)
                End If
            End If
            ' No code was given. The host still creates the device. In standalone mode no Return
            ' is reached, so the function yields Integer's default 0 and nothing is stored.
            If Not rtbParentIsStandAlone Then
                If HS2 Or HS3 Then Return oHS.NewDeviceRef(sDeviceName)
                Return oHS.NewDevice(sDeviceName)
            End If

        Catch nError
            hsWritelogEx("dalraTo", "NewDevice " & sDC, nError.Message)
            Return -1
        End Try
    End Function
    Public Function DeviceCount() As Short
        Dim iState As Integer
        Try
            iState = 20
            If rtbParentIsStandAlone Then
                iState = 30
                ' In standalone mode the count covers only devices held in DeviceDictionary.
                Return DeviceDictionary.Count
            Else
                iState = 50
                DeviceCount = oHS.DeviceCount
            End If
        Catch nError As Exception
            hsWritelogEx("dalraTo", "DeviceCount", nError.Message)
            DeviceCount = 0
        End Try
    End Function
    ''' <summary>
    ''' Standalone mode changes the cached value only if the code is present and the value differs.
    ''' Otherwise the call goes to oHS with the caller's casing; with rtbDebugLog on, the host's
    ''' current value is logged just before it is overwritten.
    ''' </summary>
    Public Sub SetDeviceValue(ByVal sDevice As String, ByVal iValue As Integer)
        Dim sDC As String
        Dim iState As Integer
        Try
            If sDevice = "" Then Exit Sub
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                Dim d As Device
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    d = DeviceDictionary(sDC)
                    iState = 60
                    If d.DeviceValue <> iValue Then
                        iState = 70
                        d.DeviceValue = iValue
                        iState = 80
                    End If
                    iState = 90
                    d = Nothing
                    iState = 100
                End If
                iState = 110
            Else
                iState = 120
                With oHS
                    iState = 41
                    If rtbDebugLog Then
                        Common.hsWritelog("dalraTo Debug", "SetDeviceValue " & sDevice & "=" & iValue.ToString & _
                        ", HS Returns " & .deviceValue(sDevice).ToString)
                    End If
                    iState = 141
                    .SetDeviceValue(sDevice, iValue)
                    iState = 160
                End With
                iState = 170
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SetDeviceValue " & sDevice, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 for an empty or uncached code in standalone mode, and 0 on any exception. Host
    ''' values are passed through unchanged and logged when rtbDebugLog is set.
    ''' </summary>
    Public Function DeviceValue(ByVal sDevice As String) As Integer
        Dim i As Integer
        Dim sDC As String
        Dim iState As Integer
        Try
            If sDevice = "" Then
                DeviceValue = 0
                Exit Function
            End If
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    Return DeviceDictionary(sDC).DeviceValue
                End If
                iState = 70
                Return 0
            End If
            i = oHS.DeviceValue(sDevice)
            If rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "DeviceValue " & sDevice & "=" & i.ToString)
            iState = 101
            Return i
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeviceValue " & sDevice, ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Standalone mode overwrites the cached string of a present code and ignores unknown codes.
    ''' Host mode forwards the call unchanged.
    ''' </summary>
    Public Sub SetDeviceString(ByVal sDevice As String, ByVal sString As String)
        Dim sDC As String
        Dim iState As Integer
        Try
            If sDevice = "" Then Exit Sub
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                Dim d As Device
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    d = DeviceDictionary(sDC)
                    iState = 60
                    d.DeviceString = sString
                    iState = 70
                    d = Nothing
                    iState = 80
                End If
                iState = 90
            Else
                iState = 100
                With oHS
                    iState = 110
                    .SetDeviceString(sDevice, sString)
                    iState = 120
                End With
                iState = 130
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SetDeviceString " & sDevice, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' "" for an empty code, an uncached standalone code or an exception; host mode asks oHS.
    ''' </summary>
    Public Function DeviceString(ByVal sDevice As String) As String
        Dim sDC As String
        Dim iState As Integer
        Try
            If sDevice = "" Then
                DeviceString = ""
                Exit Function
            End If
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    Return DeviceDictionary(sDC).DeviceString
                End If
                iState = 70
                Return ""
            End If
            iState = 100
            Return oHS.DeviceString(sDevice)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeviceString " & sDevice, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Standalone mode updates only the cache. HS2 and HS3 update the cache when the code is
    ''' present and then always send the status to oHS. Other hosts send only when the host's
    ''' current status differs.
    ''' </summary>
    Public Sub SetDeviceStatus(ByVal sDevice As String, ByVal iStatus As Short)
        Dim sDC As String
        Dim iState As Integer
        Dim nError As Exception
        Dim db As Device
        Try
            If sDevice = "" Then Exit Sub
            iState = 20

            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    db = DeviceDictionary(sDC)
                    iState = 60
                    If db.DeviceStatus <> iStatus Then
                        iState = 70
                        db.DeviceStatus = iStatus
                        If rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "SetDeviceStatus " & sDevice & "=" & CStr(iStatus))
                        iState = 80
                    End If
                    iState = 90
                    db = Nothing
                    iState = 100
                End If
                iState = 110
            ElseIf HS2 Or HS3 Then
                iState = 120
                ' The cached copy is updated first, so DeviceStatus and SendItNow see the new
                ' status even before the host reports it.
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 130
                    db = DeviceDictionary(sDC)
                    iState = 140
                    If db.DeviceStatus <> iStatus Then
                        iState = 150
                        db.DeviceStatus = iStatus
                        iState = 160
                    End If
                    iState = 170
                    db = Nothing
                    iState = 180
                End If
                Dim i As Integer = iStatus
                If HS3 Then
                    If HS3DeviceControlDictionary.ContainsKey(sDC) Then
                        Dim iHS3_Controls() As Integer = HS3DeviceControlDictionary(sDC)
                        ' For HS3 devices in HS3DeviceControlDictionary, status 3 is sent as
                        ' control element 0 and status 2 as element 1. Any other status is sent
                        ' unchanged. DeviceStatus maps element 0 back to Sprinker_Status_OFF and
                        ' element 1 to Sprinker_Status_ON.
                        If iStatus = 3 Then i = iHS3_Controls(0) Else If iStatus = 2 Then i = iHS3_Controls(1)
                    End If
                End If
                iState = 191
                oHS.SetDeviceStatus(sDevice, i)
                iState = 200
            Else
                iState = 210
                With oHS
                    iState = 221
                    If .deviceStatus(sDevice) <> iStatus Then
                        iState = 231
                        .SetDeviceStatus(sDevice, iStatus)
                        iState = 241
                    End If
                    iState = 250
                End With
                iState = 260
            End If
        Catch nError
            hsWritelogEx("dalraTo", "SetDeviceStatus " & sDevice, nError.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a device status into Sprinker_Status_ON, Sprinker_Status_OFF or St_Unknown. Standalone
    ''' mode reads the cache. HS2/HS3 query the host live only for devices in
    ''' rtoHomeseerDeviceDictionary or HS3DeviceControlDictionary. Any other host returns its raw
    ''' status. An empty code returns 0.
    ''' </summary>
    Public Function DeviceStatus(ByVal sDevice As String) As Short
        Dim iState As Integer
        Dim iStatus As Short
        Dim sDC As String
        Dim iHS3_Controls() As Integer
        Try
            If sDevice = "" Then Return 0
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    Return DeviceDictionary(sDC).DeviceStatus
                End If
                iState = 70
                Return St_Unknown
            ElseIf HS2 Or HS3 Then
                iState = 100
                If rtoHomeseerDeviceDictionary.ContainsKey(sDC) _
                Or HS3DeviceControlDictionary.ContainsKey(sDC) Then
                    Dim iDeviceStatus As Integer = oHS.DeviceStatus(sDC)
                    If HS3DeviceControlDictionary.ContainsKey(sDC) Then
                        iHS3_Controls = HS3DeviceControlDictionary(sDC)
                        ' A value equal to neither control element is reported as St_Unknown.
                        If iDeviceStatus = iHS3_Controls(0) Then
                            iStatus = Sprinker_Status_OFF
                        ElseIf iDeviceStatus = iHS3_Controls(1) Then
                            iStatus = Sprinker_Status_ON
                        Else
                            'This occurs when the first status update is ON
                            iStatus = St_Unknown
                        End If
                    Else
                        ' Devices without a control entry map host statuses 0 or 1 to off, and 2
                        ' or 100 to on. Any other number, for example 50, gives St_Unknown.
                        If iDeviceStatus < 2 Then
                            iStatus = Sprinker_Status_OFF
                        ElseIf iDeviceStatus = 2 Or iDeviceStatus = 100 Then
                            iStatus = Sprinker_Status_ON
                        Else
                            iStatus = St_Unknown
                        End If
                    End If
                    iState = 120
                    ' The mapped status is written back into the cache, so the cache follows the
                    ' host after each live read.
                    If DeviceDictionary.ContainsKey(sDC) Then
                        iState = 130
                        DeviceDictionary(sDC).DeviceStatus = iStatus
                        iState = 160
                    End If
                    iState = 170
                    Return iStatus
                End If
                iState = 190
                ' Devices not listed in either dictionary are answered from the cache alone, or
                ' St_Unknown if not cached.
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 200
                    Return DeviceDictionary(sDC).DeviceStatus
                End If
                iState = 220
                Return St_Unknown
            End If
            iState = 250
            iState = 260
            Return oHS.DeviceStatus(sDevice)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeviceStatus " & sDevice, ex.Message)
            Return St_Unknown
        End Try
    End Function
    ''' <summary>
    ''' Standalone mode changes only the cache. HS2/HS3 update the cache when present and then
    ''' forward to oHS. Other hosts only forward.
    ''' </summary>
    Public Sub SetDeviceLastChange(ByVal sDevice As String, ByVal dDate As Date)
        Dim sDC As String
        Dim iState As Integer
        Try
            If sDevice = "" Then Exit Sub
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    DeviceDictionary(sDC).DeviceLastChange = dDate
                    iState = 60
                End If
                iState = 70
            ElseIf HS2 Or HS3 Then
                iState = 80
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 90
                    DeviceDictionary(sDC).DeviceLastChange = dDate
                    iState = 100
                End If
                iState = 110
                oHS.SetDeviceLastChange(sDevice, dDate)
                iState = 120
            Else
                iState = 130
                oHS.SetDeviceLastChange(sDevice, dDate)
                iState = 140
            End If
        Catch nError As Exception
            hsWritelogEx("dalraTo", "SetDeviceLastChange " & sDevice, nError.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the current time for an empty code, an uncached standalone code or an exception, so
    ''' callers always get a date.
    ''' </summary>
    Public Function DeviceLastChange(ByVal sDevice As String) As Date
        Dim iState As Integer
        Dim sDC As String
        Try
            If sDevice = "" Then
                DeviceLastChange = Now
                Exit Function
            End If
            iState = 20
            sDC = sDevice.ToUpper
            iState = 30
            If rtbParentIsStandAlone Then
                iState = 40
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 50
                    Return DeviceDictionary(sDC).DeviceLastChange
                End If
                iState = 70
                Return Now
            End If
            iState = 100
            Return oHS.DeviceLastChange(sDevice)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeviceLastChange " & sDevice, ex.Message)
            Return Now
        End Try
    End Function
    ''' <summary>
    ''' True only when DeviceStatus maps to Sprinker_Status_ON, so an unknown or missing device
    ''' reads as not on.
    ''' </summary>
    Public Function isOn(ByVal sDevice As String) As Boolean
        Dim iState As Integer
        Try
            iState = 20
            isOn = (DeviceStatus(sDevice) = Sprinker_Status_ON)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "isOn " & sDevice, ex.Message)
            isOn = False
        End Try
    End Function
    ''' <summary>
    ''' True only when the status maps to Sprinker_Status_OFF. An exception here yields True, the
    ''' opposite fallback from isOn.
    ''' </summary>
    Public Function isOff(ByVal sDevice As String) As Boolean
        Dim iState As Integer

        Try
            iState = 0
            isOff = (DeviceStatus(sDevice) = Sprinker_Status_OFF)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "isOff " & sDevice, ex.Message)
            isOff = True
        End Try
    End Function
    ''' <summary>
    ''' Returns the one-based item of a delimited string. StringItem("a,b,c", 2, ",") gives "b", and
    ''' position 4 gives "". A position of 0 or less indexes below zero, the exception is caught and
    ''' "" comes back. Host mode defers to oHS.StringItem.
    ''' </summary>
    Public Function StringItem(ByVal sString As String, ByVal iPosition As Short, ByVal sDelimiter As String) As String
        Dim i As String
        Dim iState As Integer
        Dim arrString() As String
        Try
            iState = 20
            If rtbParentIsStandAlone Then
                iState = 30
                StringItem = ""
                iState = 40
                arrString = Split(sString, sDelimiter)
                iState = 50
                If isBounded(arrString) Then
                    iState = 60
                    If (arrString.Length - 1 >= iPosition - 1) Then
                        iState = 70
                        StringItem = arrString(iPosition - 1)
                        iState = 80
                    End If
                    iState = 90
                End If
                iState = 100
                Return StringItem
            End If
            iState = 120
            Return oHS.StringItem(sString, iPosition, sDelimiter)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "StringItem", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Standalone mode returns the cached Device whose index matches, or Nothing after a full scan.
    ''' Host mode uses GetDeviceByRef on HS2/HS3 and GetDevice otherwise. There CShort overflows for
    ''' references above 32767, the exception is caught, and the result is Nothing.
    ''' </summary>
    Public Function GetDevice(ByVal index As Integer) As Object
        Dim iState As Integer
        Try
            iState = 20
            If rtbParentIsStandAlone Then

                iState = 30
                GetDevice = Nothing
                iState = 60
                For Each x In DeviceDictionary
                    iState = 80
                    If x.Value.index = index Then
                        iState = 90
                        Return x.Value
                    End If
                    iState = 130
                Next
                iState = 150
            Else
                iState = 160
                If (HS2 Or HS3) Then
                    iState = 170
                    Return oHS.GetDeviceByRef(index)
                End If
                iState = 190
                GetDevice = oHS.GetDevice(CShort(index))
                Exit Function
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "GetDevice " & CStr(index), ex.Message)
            GetDevice = Nothing
        End Try
    End Function
    Public Function Version() As String
        If Not rtbParentIsStandAlone Then
            Version = oHS.version
        Else
            Version = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
        End If
    End Function
    ''' <summary>
    ''' Sends a logged command, but only from the master, or from a backup whose rtiBackupMode is
    ''' rtiACTIVE_BACKUP. Otherwise it returns silently. An empty code or state is also ignored.
    ''' </summary>
    Public Sub ExecX10(ByVal sDC As String, ByVal sState As String, ByVal iDuration As Short)
        Dim iState As Integer
        Dim nError As Exception
        Try
            If sDC = "" Or sState = "" Then Exit Sub
            iState = 20
            If gMaster = False And rtiBackupMode <> rtiACTIVE_BACKUP Then
                iState = 30
                Exit Sub
            Else
                iState = 50
                Call CommonExecX10(sDC.ToUpper, sState.ToUpper, False, iDuration)
            End If
        Catch nError
            hsWritelogEx("dalraTo", "ExecX10", nError.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same as ExecX10 but with logging suppressed, and without the master or backup check, so it
    ''' sends on any node.
    ''' </summary>
    Public Sub ExecX10NoLog(ByVal sDevice As String, ByVal sState As String, _
                ByVal iDuration As Short)
        Dim iState As Integer
        Dim nError As Exception
        Try
            If sDevice = "" Or sState = "" Then Exit Sub
            iState = 20
            Call CommonExecX10(sDevice.ToUpper, sState.ToUpper, True, iDuration)
        Catch nError
            hsWritelogEx("dalraTo", "ExecX10NoLog", nError.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Routes an upper-cased code and state by module type. Type 4 goes straight to SendHS. Codes
    ''' starting with rtsRain8HouseCode go to SetRain8Zone. Everything else goes through the paced
    ''' queue.
    ''' </summary>
    Private Sub CommonExecX10(ByVal sDC As String, ByVal sState As String, _
                ByVal bNoLog As Boolean, ByVal iDuration As Short)
        Dim iType As Short
        Dim iState As Integer
        Dim sMessage(9) As String
        Try
            iState = 20
            ' The module type chooses both the route here and the branch taken later in SendItNow.
            iType = GetModuleType(sDC)
            iState = 30
            'Debug Log this
            iState = 40
            If rtbDebugLog Then
                iState = 50
                sMessage(0) = "CommonExecX10, Rain8NetUPB HouseCode="
                sMessage(1) = rtsRain8HouseCode
                sMessage(2) = ", Device="
                sMessage(3) = sDC
                sMessage(4) = ", State="
                sMessage(5) = sState
                sMessage(6) = ", rtoX10CollectionCount="
                sMessage(7) = rtoX10Collection.Count
                sMessage(8) = ", iType="
                sMessage(9) = iType
                hsWritelog("dalraTo Debug", String.Concat(sMessage))
                iState = 60
            End If
            iState = 70
            ' Type 4 skips the queue and timer entirely and is logged here unless bNoLog is set.
            If iType = 4 Then
                'Hardware specific direct controls that bypass SendItNow, etc.
                'Give "DC" type device "ON 60" = XAP "DC" with Duration=60
                'Allows use of "DC" types with generic X10 lamp dimmer
                iState = 101
                If Not bNoLog Then
                    iState = 111
                    LogAction(sDC, sState)
                    iState = 121
                End If
                'Note: this allows the external device's program to receive the HS event
                'and in turn send back a status for the sprinklers device.
                iState = 80
                SendHS(sDC, sState, bNoLog)
                iState = 90
            ElseIf sDC <> "" AndAlso Not rtsRain8HouseCode = "" _
            AndAlso sDC.Substring(0, 1) = rtsRain8HouseCode.ToUpper Then
                'Zone device for Rain8NetUPB and Rain9 Modules
                iState = 100
                ' The first letter matched the upper-cased rtsRain8HouseCode, so the command goes
                ' to SetRain8Zone directly, without queueing.
                If Not bNoLog Then
                    iState = 110
                    LogAction(sDC, sState)
                    iState = 120
                End If
                'Have to ignore "Status Request" commands passed to other devices
                'during Rain8NetUPB/Rain9 "Find"
                If sDC <> "" Then
                    iState = 130
                    ' The zone number is the rest of the code: "R3" gives 3. Only the exact state
                    ' "ON" turns the zone on; "OFF" and "STATUS REQUEST" both pass False.
                    SetRain8Zone(CShort(sDC.Substring(1)), (sState = "ON"), False, iDuration, 6)
                End If
                iState = 140
            Else
                'X10 and Zone devices for Rain8LinkUPB, etc.
                iState = 150
                ' Held across the check and the send so X10Timer_Tick cannot dequeue between them.
                ' Monitor locks are re-entrant, so SendItNow calling CanSendItNow again on the
                ' same thread does not block.
                SyncLock X10Lock
                If CanSendItNow(sDC, sState, bNoLog, iType, sState) Then
                    iState = 160
                    SendItNow(sDC, sState, bNoLog, iType, OnOffToStatus(sState))
                    iState = 170
                End If
                End SyncLock
                iState = 180
            End If
        Catch nError As Exception
            hsWritelogEx("dalraTo", "CommonExecX10 " & sDC, nError.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether a command may go out now. Apart from the exception path, it returns True
    ''' only when the queue is empty and the timer is stopped. Otherwise it queues the command for
    ''' X10Timer_Tick and returns False. sRetryCommand is stored as a state string and converted
    ''' when dequeued.
    ''' </summary>
    Private Function CanSendItNow(ByVal sDevice As String, ByVal sState As String, _
            ByVal bNoLog As Boolean, ByVal iType As Short, ByVal sRetryCommand As String) As Boolean
        Dim command As X10Command
        Dim iState As Integer
        Try
            iState = 20
            If rtoX10Collection.Count = 0 And Not X10Timer.Enabled Then
                'Make sure queue is empty and command time has expired before sending new command
                iState = 40
                If rtbDebugLog Then
                    iState = 50
                    Common.hsWritelog("dalraTo Debug", "CanSendItNow True for " & sDevice)
                    iState = 60
                End If
                iState = 30
                CanSendItNow = True
                Exit Function
            End If
            iState = 80
            command = New X10Command
            iState = 90
            With command
                iState = 100
                .Command_Renamed = sState
                iState = 110
                .DC = sDevice
                iState = 120
                .ModuleType = iType
                iState = 130
                .NoLog = bNoLog
                .RetryCommand = sRetryCommand
                iState = 140
            End With
            ' oRealTimeClass.RemoveDCFromQueue is called for the device before the new command is
            ' enqueued.
            oRealTimeClass.RemoveDCFromQueue(sDevice)
            iState = 150
            rtoX10Collection.Enqueue(command)
            iState = 160
            command = Nothing
            iState = 170
            With X10Timer
                iState = 180
                ' An idle timer is started with rtiX10CommandDelay; a running one is left alone so
                ' the current interval is not extended.
                If Not .Enabled Then
                    .Stop()
                    iState = 190
                    .Interval = rtiX10CommandDelay 'time base between commands
                    iState = 200
                    .Start()
                    iState = 210
                End If
                iState = 220
            End With
            iState = 240
            If rtbDebugLog Then
                iState = 250
                Common.hsWritelog("dalraTo Debug", "CanSendItNow Queued for " & sDevice & _
                        ", queue size =" & rtoX10Collection.Count)
                iState = 260
            End If
            iState = 230
            CanSendItNow = False
        Catch nError As Exception
            hsWritelogEx("dalraTo", "CanSendItNow " & sDevice & "=" & sState, nError.Message)
            ' On an exception it returns True, so the caller sends the command directly rather
            ' than dropping it.
            CanSendItNow = True
        End Try
    End Function
    Public Sub SendItNow(ByVal sDC As String, ByVal sState As String, _
                ByVal bNoLog As Boolean, ByVal iType As Short, _
                ByVal iRetryCommand As Byte)
        'kick off the enqueued command
        Dim iState As Integer
        Dim iLastStatus As Integer
        Try
            iState = 20
            ' Restarting the timer opens a full rtiX10CommandDelay window after every send, and
            ' CanSendItNow queues whatever arrives during it. Three commands in quick succession
            ' go out at 0, 1 and 2 intervals; the third tick finds the queue empty and leaves the
            ' timer stopped.
            With X10Timer
                .Stop()
                iState = 30
                .Interval = rtiX10CommandDelay
                iState = 40
                .Start()
                iState = 50
            End With
            iState = 60
            'This is only logging the current device being sent by
            'either X10 or Zone Control
            If Not bNoLog And (gLogStatus Or sState <> "STATUS REQUEST") Then
                iState = 70
                ' Logged unless bNoLog is set; STATUS REQUEST commands are logged only when
                ' gLogStatus is set.
                LogAction(sDC, sState)
                iState = 80
            End If
            iState = 90
            iLastStatus = OnOffToStatus(sState)
            iState = 100
            ' The device and target status are recorded in the two global fields before any
            ' hardware or host call is made.
            gInternallyCommandedDevice = sDC
            iState = 110
            gInternallyCommandedStatus = iLastStatus
            iState = 120
            If rtbDebugLog Then
                iState = 130
                Common.hsWritelog("dalraTo Debug", "SendItNow " & sDC & "=" & sState & _
                    " , DictionaryExists=" & DeviceDictionary.ContainsKey(sDC) & _
                    ", Type=" & iType & _
                    ", Interface=" & rtiX10InterfaceOption)
                iState = 140
            End If
            iState = 150
            ' Standalone, HS2 and HS3 act only on devices in DeviceDictionary; a command for an
            ' uncached code sends nothing in this branch.
            If rtbParentIsStandAlone Or HS2 Or HS3 Then
                iState = 160
                If DeviceDictionary.ContainsKey(sDC) Then
                    iState = 170
                    ' Type 1: the cache is updated only when the status actually changes, and the
                    ' change time moves to now. On HS3 with an interface other than
                    ' rtiX10_INTERFACE_HOMESEER, the new status is mirrored to the host through
                    ' hs.
                    If iType = 1 Then
                        Dim d As Device
                        iState = 180
                        d = DeviceDictionary(sDC)
                        iState = 190
                        If d.DeviceStatus <> iLastStatus Then
                            iState = 200
                            d.DeviceLastChange = Now
                            iState = 210
                            d.DeviceStatus = iLastStatus
                            If HS3 And rtiX10InterfaceOption <> rtiX10_INTERFACE_HOMESEER Then
                                hs.SetDeviceLastChange(sDC, d.DeviceLastChange)
                                hs.SetDeviceStatus(sDC, iLastStatus)
                            End If
                            iState = 220
                        End If
                        iState = 230
                        d = Nothing
                        iState = 240
                        'X10 devices sending ON or OFF
                        If rtiRFInterfaceOption = 2 Then
                            ' RF option 2 routes through SendHS; any other option goes to
                            ' oRain8X10Class.Rain8RFSend with the numeric status.
                            iState = 250
                            SendHS(sDC, sState, bNoLog)
                            iState = 260
                        Else
                            iState = 270
                            oRain8X10Class.Rain8RFSend(sDC, iLastStatus)
                            iState = 280
                        End If
                        iState = 290
                        'X10
                    ElseIf iType = 2 Then
                        ' Type 2 follows the same cache update as type 1, then sends through
                        ' SendHS when the interface is TOTALCONTROL_X10, otherwise through
                        ' oCM11AClass.SendCM11A.
                        iState = 300
                        Dim d As Device
                        d = DeviceDictionary(sDC)
                        iState = 310
                        If d.DeviceStatus <> iLastStatus Then
                            iState = 320
                            d.DeviceLastChange = Now
                            iState = 330
                            d.DeviceStatus = iLastStatus
                            If HS3 And rtiX10InterfaceOption <> rtiX10_INTERFACE_HOMESEER Then
                                hs.SetDeviceLastChange(sDC, d.DeviceLastChange)
                                hs.SetDeviceStatus(sDC, iLastStatus)
                            End If
                            iState = 340
                        End If
                        iState = 350
                        d = Nothing
                        iState = 360
                        'We set the last status even if transmission is turned off since we are commanding
                        'the next action based on this last status
                        If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                            iState = 370
                            SendHS(sDC, sState, bNoLog)
                            iState = 381
                        Else
                            iState = 390
                            oCM11AClass.SendCM11A(sDC, iLastStatus, iRetryCommand, False)
                            iState = 400
                        End If
                        iState = 410
                        'Rain4
                    ElseIf iType = 3 Then
                        ' Type 3 never changes the cache here. It only chooses between a status
                        ' request and a command, through SendHS or the oCM11AClass calls.
                        iState = 420
                        ' With gRain8X102ConfigUsed at 0, an St_Unknown target becomes a status
                        ' request; other targets go through SendCM11A with True. With any other
                        ' setting, SendCM11A_Status receives the target status instead.
                        If gRain8X102ConfigUsed = 0 Then
                            iState = 430
                            If iLastStatus = St_Unknown Then
                                iState = 440
                                If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                                    ' On HS3 a STATUS REQUEST for a type 3 device is not forwarded
                                    ' through SendHS.
                                    If Not (HS3 And sState = "STATUS REQUEST") Then
                                        iState = 450
                                        SendHS(sDC, sState, bNoLog)
                                    End If
                                    iState = 460
                                Else
                                    iState = 470
                                    ' The fixed value 15 is passed in place of a status for this
                                    ' request.
                                    oCM11AClass.SendCM11A_Status(sDC, 15, iRetryCommand)
                                    iState = 480
                                End If
                                iState = 490
                            Else
                                iState = 500
                                If rtiX10InterfaceOption = TOTALCONTROL_X10 Then   ' 2 = 3rd party driver... totalcontrol
                                    iState = 510
                                    SendHS(sDC, sState, bNoLog)
                                    iState = 382
                                    iState = 520
                                Else
                                    iState = 530
                                    oCM11AClass.SendCM11A(sDC, iLastStatus, iRetryCommand, True)
                                    iState = 540
                                End If
                                iState = 550
                            End If
                            iState = 560
                        Else
                            iState = 570
                            If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                                iState = 580
                                SendHS(sDC, sState, bNoLog)
                                iState = 590
                            Else
                                iState = 600
                                oCM11AClass.SendCM11A_Status(sDC, iLastStatus, iRetryCommand)
                                iState = 610
                            End If
                            iState = 620
                        End If
                        iState = 630
                    Else
                        ' Remaining types update the cache like types 1 and 2. They are sent only
                        ' when the interface is TOTALCONTROL_X10; otherwise the status is recorded
                        ' and nothing is transmitted.
                        iState = 640
                        Dim d As Device
                        d = DeviceDictionary(sDC)
                        iState = 650
                        If d.DeviceStatus <> iLastStatus Then
                            iState = 660
                            'Used by LastOnTimeAggregate and LastOnTime
                            'these are set by changing the device last change
                            'and filtering by the status
                            d.DeviceLastChange = Now
                            iState = 670
                            d.DeviceStatus = iLastStatus
                            If HS3 And rtiX10InterfaceOption <> rtiX10_INTERFACE_HOMESEER Then
                                hs.SetDeviceLastChange(sDC, d.DeviceLastChange)
                                hs.SetDeviceStatus(sDC, iLastStatus)
                            End If
                            iState = 680
                        End If
                        iState = 690
                        If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                            iState = 700
                            SendHS(sDC, sState, bNoLog)
                            iState = 710
                        End If
                        iState = 720
                        d = Nothing
                        iState = 730
                    End If
                    iState = 740
                End If

                iState = 750
            Else
                ' Other hosts: oHS receives the status directly instead of the cache, and the type
                ' chooses the transmit call as above.
                iState = 760
                If iType = 1 Then
                    iState = 770
                    oHS.SetDeviceStatus(sDC, iLastStatus)
                    iState = 780
                    If rtiRFInterfaceOption = 2 Then
                        iState = 790
                        SendHS(sDC, sState, bNoLog)
                        iState = 800
                    Else
                        iState = 810
                        oRain8X10Class.Rain8RFSend(sDC, iLastStatus)
                        iState = 820
                    End If
                    iState = 830
                ElseIf iType = 2 Then
                    iState = 840
                    oHS.SetDeviceStatus(sDC, iLastStatus)
                    iState = 850
                    ' This check uses rtiX10_INTERFACE_HOMESEER, while the type 2 branch above
                    ' uses TOTALCONTROL_X10.
                    If rtiX10InterfaceOption = rtiX10_INTERFACE_HOMESEER Then
                        iState = 860
                        SendHS(sDC, sState, bNoLog)
                        iState = 383
                        iState = 870
                    Else
                        iState = 880
                        oCM11AClass.SendCM11A_Status(sDC, iLastStatus, iRetryCommand)
                        iState = 890
                    End If
                    iState = 900
                ElseIf iType = 3 Then
                    iState = 910
                    If iLastStatus = St_Unknown Then
                        iState = 920
                        If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                            iState = 930
                            SendHS(sDC, sState, bNoLog)
                            iState = 940
                        Else
                            iState = 950
                            oCM11AClass.SendCM11A_Status(sDC, 15, iRetryCommand)
                            iState = 960
                        End If
                        iState = 970
                    Else
                        iState = 980
                        If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                            iState = 990
                            SendHS(sDC, sState, bNoLog)
                            iState = 384
                            iState = 1000
                        Else
                            iState = 1010
                            oCM11AClass.SendCM11A(sDC, iLastStatus, iRetryCommand, True)
                            iState = 1020
                        End If
                        iState = 1030
                    End If
                    iState = 1040
                Else
                    ' Remaining types are acted on only with TOTALCONTROL_X10, where both the
                    ' status and the command go to the host.
                    iState = 1050
                    If rtiX10InterfaceOption = TOTALCONTROL_X10 Then
                        iState = 1060
                        oHS.SetDeviceStatus(sDC, iLastStatus)
                        iState = 1070
                        SendHS(sDC, sState, bNoLog)
                        iState = 1080
                    End If
                    iState = 1090
                End If
                iState = 1100
            End If
            iState = 1110

            ' After a type 3 on/off command on the rtiX10_INTERFACE_HOMESEER interface, outside
            ' HS3, a STATUS REQUEST follows. The timer was just restarted above, so CanSendItNow
            ' normally queues it with the original state as its retry command. The nested call
            ' cannot repeat this step, because its state is STATUS REQUEST.
            If iType = 3 And sState <> "STATUS REQUEST" _
                    And rtiX10InterfaceOption = rtiX10_INTERFACE_HOMESEER And Not HS3 Then
                iState = 1120
                If gRain8X102ConfigUsed = 0 Then
                    iState = 1130
                    If CanSendItNow(sDC, "STATUS REQUEST", bNoLog, iType, sState) Then
                        iState = 1140
                        SendItNow(sDC, "STATUS REQUEST", bNoLog, iType, OnOffToStatus(sState))
                        iState = 1150
                    End If
                    iState = 1160
                End If
                iState = 1170
            End If
        Catch nError As Exception
            hsWritelogEx("dalraTo", "SendItNow " & sDC, nError.Message)
        End Try
    End Sub
    Private Sub SendX10xAP(ByVal sDC As String, ByVal sState As String, ByVal iType As Short)
        ' Builds an xAP-X10.request message for rtsX10XapTargetAddress with Device and Command
        ' pairs, using the same Chr(1)/Chr(0) layout as Writelog.
        xapGlobal.SendXapBuffered(rtsX10XapTargetAddress, "xAP-X10.request", "xAP-X10.request", "Device" & Chr(1) & sDC & Chr(0) & _
                                  "Command" & Chr(1) & sState, "", "")

    End Sub
    ''' <summary>
    ''' Hands a command to the host. On HS3 it sets a device status, mapped through
    ''' HS3DeviceControlDictionary when the code has an entry. Otherwise it calls ExecX10 or
    ''' ExecX10NoLog and may mirror the result into the device value.
    ''' </summary>
    Private Sub SendHS(ByVal sDC As String, ByVal sState As String, ByVal bNoLog As Boolean)
        Dim iStatus As Short
        iStatus = OnOffToStatus(sState)
        gInternallyCommandedDevice = sDC
        gInternallyCommandedStatus = iStatus
        Dim iControl As Integer
        If HS3 Then
            ' For a control device the status becomes an element number: on selects element 1 and
            ' anything else element 0. That element's control value is what gets sent.
            If HS3DeviceControlDictionary.ContainsKey(sDC) Then
                If iStatus = Sprinker_Status_ON Then
                    iStatus = 1
                Else
                    iStatus = 0
                End If
                iControl = HS3DeviceControlDictionary(sDC)(iStatus)
            Else
                iControl = iStatus
            End If
            Console.WriteLine(sDC & "=" & iControl.ToString)
            Dim iRef As Integer = hs.DeviceExists(sDC)
            ' rtbInternalValveCommand is raised before the host status is set.
            rtbInternalValveCommand = True
            Console.Write("SendHS " & sDC & "=" & iControl.ToString)
            oHS.SetDeviceStatus(sDC, iControl)
        Else
            If bNoLog Then
                oHS.ExecX10NoLog(sDC, sState)
            Else
                oHS.ExecX10(sDC, sState)
            End If
            'UseDeviceValue changes which is used for HS execution
            'This code sets the "other" field to be consistent with DeviceStartup or Action_Timed events
            If rtbUseDeviceValue Then
                ' With rtbUseDeviceValue set, status 2 stores device value 1 and every other
                ' status stores 0.
                If iStatus = 2 Then
                    oHS.SetDeviceValue(sDC, 1)
                Else
                    oHS.SetDeviceValue(sDC, 0)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Standalone mode returns the string last stored by ComputeSunriseAndSunset, which is unset
    ''' until that runs. Host mode asks oHS.
    ''' </summary>
    Public Function Sunrise() As String
        If rtbParentIsStandAlone Then
            Sunrise = sSunrise
            Exit Function
        End If
        Sunrise = oHS.Sunrise
    End Function
    ''' <summary>
    ''' Same rule as Sunrise, using the stored sunset string.
    ''' </summary>
    Public Function Sunset() As String
        If rtbParentIsStandAlone Then
            Sunset = sSunset
            Exit Function
        End If
        Sunset = oHS.Sunset
    End Function
    ''' <summary>
    ''' Standalone mode returns "" for the user and "0" for SystemUpTime; both come from oHS
    ''' otherwise.
    ''' </summary>
    Public Function WEBLoggedInUser() As String
        If rtbParentIsStandAlone Then
            WEBLoggedInUser = ""
            Exit Function
        End If
        WEBLoggedInUser = oHS.WEBLoggedInUser
    End Function
    Public Function SystemUpTime() As String
        If rtbParentIsStandAlone Then
            SystemUpTime = "0"
            Exit Function
        End If
        SystemUpTime = oHS.SystemUpTime
    End Function
    ''' <summary>
    ''' UBound throws for a Nothing array, which the catch turns into False. For any real array it
    ''' returns an integer, so IsNumeric gives True.
    ''' </summary>
    Private Function isBounded(ByVal arrTemp() As String) As Boolean
        Dim iState As Integer
        Try
            iState = 20
            isBounded = IsNumeric(UBound(arrTemp))
        Catch ex As Exception
            isBounded = False
        End Try
    End Function
    ''' <summary>
    ''' RegisterEventCB, AddVoiceCommand, the RegisterLink calls and SendEmail are forwarded to oHS
    ''' in host mode and do nothing standalone.
    ''' </summary>
    Public Sub RegisterEventCB(ByVal iMask As Integer, ByVal frm As Object)
        If rtbParentIsStandAlone Then
            'Forget it!
        Else
            oHS.RegisterEventCB(iMask, frm)
        End If
    End Sub
    ''' <summary>
    ''' Standalone mode removes the first cached device whose ref equals iRef, and nothing if none
    ''' matches. Host mode asks oHS to delete it.
    ''' </summary>
    Public Sub DeleteDevice(ByVal iRef As Integer)
        Dim d As Device
        Dim iState As Integer
        Try
            iState = 20
            If rtbParentIsStandAlone Then
                iState = 50
                For Each x As KeyValuePair(Of String, Device) In DeviceDictionary
                    iState = 60
                    d = x.Value
                    iState = 70
                    If d.ref = iRef Then
                        iState = 80
                        DeviceDictionary.Remove(x.Key)
                        iState = 90
                        ' The loop must end right after Remove, because a Dictionary enumerator
                        ' throws if iterated after the collection changes.
                        Exit For
                    End If
                    iState = 110
                    d = Nothing
                    iState = 120
                Next
                iState = 130
            Else
                iState = 140
                oHS.DeleteDevice(iRef)
                iState = 150
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeleteDevice " & iRef, ex.Message)
        End Try
    End Sub
    Public Function CreateStringClass() As FastString
        ' Each call returns a new FastString, which the caller must dispose.
        Return New FastString
    End Function
    Public Sub AddVoiceCommand(ByVal sCommand As String)
        If rtbParentIsStandAlone Then
            'Forget it!
        Else
            oHS.AddVoiceCommand(sCommand)
        End If
    End Sub
    ''' <summary>
    ''' Standalone mode just sleeps 100 ms; host mode lets oHS process its events.
    ''' </summary>
    Public Sub WaitEvents()
        If rtbParentIsStandAlone Then
            System.Threading.Thread.Sleep(100)
        Else
            oHS.WaitEvents()
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing unless HS2 or HS3 is set, so standalone callers get no enumerator;
    ''' GetEventEnumerator follows the same rule.
    ''' </summary>
    Public Function GetDeviceEnumerator()
        If HS2 Or HS3 Then
            Return oHS.GetDeviceEnumerator
        End If
        Return Nothing
    End Function
    Public Function GetEventEnumerator()
        If HS2 Or HS3 Then
            Return oHS.GetEventEnumerator
        End If
        Return Nothing
    End Function
    Public Sub SetLastVoiceCommand(ByVal s As String)
        ' The stored text is returned by LastVoiceCommand only in standalone mode.
        sLastVRCommand = s
    End Sub
    Public Function LastVoiceCommand() As String
        If rtbParentIsStandAlone Then
            LastVoiceCommand = sLastVRCommand
            'Forget it!
            Exit Function
        End If
        LastVoiceCommand = oHS.LastVoiceCommand
    End Function
    Public Sub RegisterLink(ByRef o As Object)
        If rtbParentIsStandAlone Then
            'Forget it!
        Else
            oHS.RegisterLink(o)
        End If
    End Sub
    Public Sub RegisterConfigLink(ByRef o As Object, _
       ByVal sInterfaceName As String)
        If rtbParentIsStandAlone Then
            'Forget it!
        Else
            oHS.RegisterConfigLink(o, sInterfaceName)
        End If
    End Sub
    Public Sub RegisterLinkEx(ByRef Obj As Object, ByVal sInterfaceName As String)
        If rtbParentIsStandAlone Then
            'Forget it!
        Else
            oHS.RegisterLinkEx(Obj, sInterfaceName)
        End If
    End Sub
    ''' <summary>
    ''' The xAP speech is sent whenever gXapVoice is set, in either mode; host mode additionally
    ''' asks oHS to speak.
    ''' </summary>
    Public Sub Speak(ByVal s As String)
        If gXapVoice Then xAPModule.XapSpeak(s)
        If rtbParentIsStandAlone Then
            'Forget it!
        Else
            oHS.Speak(s)
        End If
    End Sub
    Public Function InterfaceVersion() As Short
        ' A fixed value, 2, with no dependence on mode or host.
        Return 2
    End Function
    Public Sub ExecIO(ByVal code As String, ByVal cmd As String, ByVal brightness As Short, ByVal iData1 As Short)
    End Sub
    Public Sub SetHideProperty(ByVal sDC As String, ByVal bHide As Boolean)
        ' The code is used exactly as given, with no upper-casing, and unknown codes are ignored.
        If DeviceDictionary.ContainsKey(sDC) Then DeviceDictionary(sDC).Hide = bHide
    End Sub
    Public Sub SendEmail(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, _
            ByVal sBody As String, Optional ByVal sAttachmentPath As String = "")
        If rtbParentIsStandAlone Then
            'Not available in standalone mode
        Else
            If rtbDebugLog Then
                hsWritelog("dalraTo Debug", "SendEmail via HS to " & sTo & ", From " & sFrom & _
                ", Attachment from " & sAttachmentPath)
            End If

            ' The attachment path defaults to "" when not supplied.
            oHS.SendEmail(sTo, sFrom, sSubject, sBody, sAttachmentPath)

        End If
    End Sub
    Public Function WebServerPort() As String
        ' Returns the global gServerPort whatever the mode.
        Return gServerPort
    End Function

    ''' <summary>
    ''' Runs on each Elapsed event and sends at most one queued command per tick. The same shared
    ''' lock as CommonExecX10 keeps enqueue and dequeue from interleaving.
    ''' </summary>
    Public Sub X10Timer_Tick(sender As Object, eventArgs As System.EventArgs) Handles X10Timer.Elapsed
        Dim iState As Integer
        Dim command As X10Command
        Dim oTimer As System.Timers.Timer
        Try
            SyncLock X10Lock
            iState = 20
            oTimer = Me.X10Timer
            iState = 30
            ' The timer is stopped first. When the queue turns out to be empty it stays stopped,
            ' so the next CanSendItNow sends immediately.
            oTimer.Stop()
            iState = 40
            If rtbDebugLog Then
                iState = 50
                Common.hsWritelog("dalraTo Debug", "X10Timer " & rtoX10Collection.Count.ToString)
                iState = 60
            End If
            iState = 70
            If rtoX10Collection.Count > 0 Then
                iState = 80
                'execute the commands piling up in the collection
                command = CType(rtoX10Collection.Dequeue, X10Command)
                iState = 100
                iState = 110
                ' The command goes to hs.SendItNow with its stored retry state converted by
                ' OnOffToStatus. Any exception is logged, and that command is not queued again.
                hs.SendItNow(command.DC, command.Command_Renamed, command.NoLog, _
                    command.ModuleType, OnOffToStatus(command.RetryCommand))
                iState = 120
                iState = 130
                command = Nothing
                iState = 140
            End If
            iState = 150
            oTimer = Nothing
            End SyncLock
        Catch nError As Exception
            hsWritelogEx("dalraTo", "X10Timer_Timer", nError.Message)
        End Try
    End Sub
End Class
