' Builds the in-memory Rain8 lookup tables from the dalraTo.ini settings, and converts old zone
' and wiring keys to a group-and-position form. BuildRain8Dictionary first maps each Rain8Net
' module name to its port index. It then reads the Rain8Units section into a table sorted by code,
' creates one Rain8Device per entry, and registers it by unit key, by DC code and, for one module
' type, in the X-10 table. After that it marks devices named in WIRING as in use and calls
' UpdateInAreaDeviceAssociations, which sets InArea from the ZONES section. SetModuleIndex reads
' the port map built in the first step, so that map must be filled before devices are created.
Option Strict Off
Option Explicit On
Imports Scheduler
Partial Module ASPInit
    ''' <summary>
    ''' Rebuilds the shared dictionaries on each call. Any exception is logged and ends the build at
    ''' that point, which leaves whatever had been added so far and skips the later wiring and zone
    ''' steps.
    ''' </summary>
    Public Sub BuildRain8Dictionary()
        Dim i, iDCindex As Integer
        Dim m As Short
        Dim s(1) As String

        Dim iCount As Integer

        Dim Settings() As String
        Dim sRain8NetUnits As String
        Dim sDebug As String

        Dim sAddress As String
        Dim sType As String

        Dim sDQ As String
        Dim Xparam1() As String
        Dim sTemp() As String
        Dim sHex As String

        'dc consists two parts: A1, B1, etc = physical letter and logical number
        'read the rain8net entries
        Dim rowUnit As DataRow
        Dim dvUnit As DataView
        Dim dsSorter As DataSet
        Dim dvRain8Device As Rain8Device
        Dim dtUnit As DataTable
        Dim rv As DataRowView
        Dim sUnitDC As String
        Dim s1() As String
        Dim SortDC As String
        'get the Rain8Net Module ascii dc from the Rain8Net custom module settings
        Dim sHCa As String = GlobalData.hs.GetIniSetting("Homeseer Devices", "Rain8HC", "R", "dalraTo.ini")
        Dim sVersion As String
        Dim sDC As String

        Try
            'first let's see if all the rain8net entered in the ini file are valid (there is a dictionary entry)
            RTData.rtoRain8NetIndexDictionary = New Dictionary(Of String, Int16)(System.StringComparer.CurrentCultureIgnoreCase)
            For m = 0 To RTData.rtiRain8NetMasterUbound
                sRain8NetUnits = Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", Rain8Module.Rain8Key("Rain8NetUnits", m), GlobalData.gRain8NetUnitsDefault, "dalraTo.ini"), """", "")
                If sRain8NetUnits <> "" Then
                    Settings = Split(sRain8NetUnits, ",")
                    For i = 0 To Settings.Length - 1
                        If RTData.rtoRain8NetIndexDictionary.ContainsKey(Trim(Settings(i))) Then
                            Common.hsWritelog("dalraTo", "BuildRain8Dictionary Rain8Net module " & Settings(i) & " is connected to more than one port")
                        Else
                            If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "BuildRain8Dictionary Adding Module " & Trim(Settings(i)) & " at index " & m & ", input=" & CStr(sRain8NetUnits))
                            'add to dictionary
                            RTData.rtoRain8NetIndexDictionary.Add(Trim(Settings(i)), m)
                        End If
                    Next i
                End If
            Next m
            ' The unit and device dictionaries start empty on each build, so entries removed from
            ' the INI do not linger; X102Dictionary is not cleared here.
            GlobalData.Rain8UnitDictionary.Clear()
            GlobalData.Rain8DeviceDictionary.Clear()
            iDCindex = 0
            ' The section comes back as key=value entries separated by null characters, with all
            ' double quotes removed.
            sDQ = Replace(GlobalData.hs.GetINISection("Rain8Units", "dalraTo.ini"), """", "")
            If sDQ <> "" Then
                Xparam1 = Split(sDQ, vbNullChar)
                ' This table exists only to sort the entries by sortDC before the devices are
                ' created; every column holds text.
                dsSorter = New DataSet("Sorter")
                dtUnit = dsSorter.Tables.Add("Items")
                With dtUnit.Columns
                    .Add("DC", Type.GetType("System.String"))
                    .Add("sortDC", Type.GetType("System.String"))
                    .Add("DisplayDC", Type.GetType("System.String"))
                    .Add("Timeout", Type.GetType("System.String"))
                    .Add("Version", Type.GetType("System.String"))
                    .Add("Unit", Type.GetType("System.String"))
                    .Add("Valve", Type.GetType("System.String"))
                    .Add("Key", Type.GetType("System.String"))
                    .Add("Pump", Type.GetType("System.String"))
                End With
                For iCount = 0 To Xparam1.Length - 1
                    If Xparam1(iCount) <> "" Then
                        ' InStr is 1-based, so i is the position of the '=' and i > 2 requires a
                        ' key of at least two characters; s(0) gets the key and s(1) everything
                        ' after the '='.
                        i = InStr(Xparam1(iCount), "=")
                        If i > 2 Then
                            s(0) = Xparam1(iCount).Substring(0, i - 1)
                            s(1) = Xparam1(iCount).Substring(i)
                            If s(1) <> "" And s(0).Length > 5 Then 'Rain8:A1
                                'Version:Unit:Valve
                                'Timeout, 12
                                'DC 'Display
                                '1 2 3        4
                                s1 = Split(s(0), ":")
                                ' The key splits into version, unit and valve, and the value into
                                ' DC, timeout and pump flag. For example, key Ver:3:2 with value
                                ' A1,12,true gives version Ver, unit 3, valve 2, DC A1, timeout 12
                                ' and pump on.
                                sTemp = Split(s(1), ",")
                                'check if using 3rd party HC for Rain8NET
                                If GlobalData.HS3 And sTemp(0).Substring(0, 1) = "R" Then sTemp(0) = sHCa & sTemp(0).Substring(1)
                                ' Entries with fewer than three parts on either side are skipped
                                ' without a log entry; any extra parts are ignored.
                                If sTemp.Length - 1 >= 2 And s1.Length - 1 >= 2 Then
                                    rowUnit = dtUnit.NewRow
                                    rowUnit("Key") = s(0)
                                    rowUnit("Version") = Trim(s1(0))   'version
                                    rowUnit("Unit") = Trim(s1(1))      'unit number
                                    rowUnit("Valve") = Trim(s1(2))
                                    rowUnit("DC") = sTemp(0).ToUpper
                                    'now find the sorted DC
                                    sHex = "0" & sTemp(0).Substring(1)
                                    ' The letter is kept and the number padded to two digits so A2
                                    ' sorts before A10. A2 gives "02" and sortDC A02, while A12
                                    ' gives "012", whose last two characters make A12; only the
                                    ' last two digits are kept.
                                    rowUnit("sortDC") = sTemp(0).Substring(0, 1) & sHex.Substring(sHex.Length - 2)
                                    ' DisplayDC is the plain DC in standalone mode, the
                                    ' HTML-encoded DC when zone labels are off, and otherwise Z
                                    ' plus a running count. The count advances in the order
                                    ' entries appear in the section, before sorting, so Z numbers
                                    ' need not follow sorted DC order.
                                    If RTData.rtbParentIsStandAlone Then     'EXPANDED MODE
                                        rowUnit("DisplayDC") = sTemp(0).ToUpper
                                    ElseIf Not GlobalData.gZoneLabel Then
                                        rowUnit("DisplayDC") = Common.EncodeHTML(sTemp(0).ToUpper)
                                    Else
                                        iDCindex += 1
                                        rowUnit("DisplayDC") = "Z" & iDCindex
                                    End If
                                    rowUnit("Timeout") = Trim(sTemp(1))
                                    rowUnit("Pump") = Trim(sTemp(2))
                                    dtUnit.Rows.Add(rowUnit)
                                End If
                            End If
                        End If
                    End If
                Next iCount
                ' Iterating the sorted default view creates the devices, and adds them to the
                ' dictionaries, in sortDC order.
                dvUnit = dtUnit.DefaultView
                dvUnit.Sort = "sortDC"
                For Each rv In dvUnit
                    dvRain8Device = New Rain8Device
                    sUnitDC = rv.Item("DC").ToString
                    sVersion = rv.Item("Version").ToString
                    'need to populate the dictionary list
                    With dvRain8Device
                        .DC = sUnitDC
                        .DisplayDC = rv.Item("DisplayDC").ToString
                        ' Val reads the leading number of the timeout text and gives 0 when there
                        ' is none.
                        .TimeOut = Val(rv.Item("Timeout").ToString)
                        .Version = sVersion
                        .Unit = rv.Item("Unit").ToString
                        .Valve = rv.Item("Valve").ToString
                        sDC = rv.Item("Pump").ToString
                        If sDC <> "" Then
                            ' Pump is on only when the text is "true" in any letter case; any
                            ' other text, or none, leaves it off.
                            .Pump = (sDC.ToLower = "true")
                        Else
                            .Pump = False
                        End If
                        ' The index depends on the port map filled at the start of this method.
                        .index = SetModuleIndex(sVersion, .Unit)
                    End With
                    ' The unit dictionary is keyed by the full untrimmed INI key and the device
                    ' dictionary by the uppercased DC. When two entries share a key, the first in
                    ' sorted order is kept and later ones are dropped without a log entry.
                    If Not GlobalData.Rain8UnitDictionary.ContainsKey(rv.Item("key").ToString) Then GlobalData.Rain8UnitDictionary.Add(rv.Item("key").ToString, dvRain8Device)
                    If Not GlobalData.Rain8DeviceDictionary.ContainsKey(rv.Item("DC")) Then GlobalData.Rain8DeviceDictionary.Add(rv.Item("DC").ToString, dvRain8Device)

                    ' Devices whose version equals module type 3 are also registered in
                    ' X102Dictionary under their DC; an entry already there for that DC is kept.
                    If sVersion = RTData.rtsModuleType(3) Then    'make a dictionary of Rain8x102 devices using the module address and device A1, B1,... as the value
                        'X-10 code
                        sAddress = sUnitDC
                        If Not GlobalData.X102Dictionary.ContainsKey(sAddress) Then GlobalData.X102Dictionary.Add(sAddress, dvRain8Device)
                    End If
                    dvRain8Device = Nothing
                Next rv
                dtUnit = Nothing
            End If

            'now read in the used devices
            sDQ = Replace(GlobalData.hs.GetINISection("WIRING", "dalraTo.ini"), """", "")
            If sDQ <> "" Then
                Settings = Split(sDQ, vbNullChar)
                For iCount = 0 To Settings.Length - 1
                    ' Only WIRING entries whose key starts with VALVE, in any case, are used; the
                    ' text after the '=' names either a unit key or a DC.
                    If Settings(iCount) <> "" AndAlso Settings(iCount).Substring(0, 5).ToUpper = "VALVE" Then
                        i = InStr(Settings(iCount), "=")
                        If i > 0 Then
                            sAddress = Settings(iCount).Substring(i)
                            ' Values longer than three characters are taken as unit keys and
                            ' translated to that unit's DC, while shorter ones are used directly
                            ' as DC codes. A unit key not found is left unchanged and then logged
                            ' as missing below.
                            If sAddress.Length > 3 Then
                                'translate address to dc on old UI settings
                                If GlobalData.Rain8UnitDictionary.ContainsKey(sAddress) Then sAddress = GlobalData.Rain8UnitDictionary(sAddress).DC
                            End If
                            If sAddress <> "" Then
                                ' A wiring value with no matching device is logged and otherwise
                                ' ignored.
                                If GlobalData.Rain8DeviceDictionary.ContainsKey(sAddress) Then GlobalData.Rain8DeviceDictionary(sAddress).InUse = True Else Common.hsWritelog("dalraTo", "BuildRain8Dictionary " & sAddress & " is in wiring list but not in Device dictionary")
                            End If
                        End If
                    End If
                Next iCount
            End If


            'now update the zone In Area property for each device and unit
            UpdateInAreaDeviceAssociations()
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "BuildRain8Dictionary", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a zero-based index for a device. For module type 6 it is the unit number minus one,
    ''' floored at 0, so unit 3 gives 2 and unit 0 or non-numeric text gives 0. Other types take the
    ''' port index stored for the unit name, matched ignoring case, and fall back to 0 when the unit
    ''' is on no port.
    ''' </summary>
    Private Function SetModuleIndex(ByVal sType As String, ByVal sUnit As String) As Int16
        SetModuleIndex = 0
        If sType = RTData.rtsModuleType(6) Then
            SetModuleIndex = CShort(Val(sUnit)) - 1
            If SetModuleIndex < 0 Then SetModuleIndex = 0
        Else
            If RTData.rtoRain8NetIndexDictionary.ContainsKey(sUnit) Then
                SetModuleIndex = RTData.rtoRain8NetIndexDictionary(sUnit)

            Else    'first time through we have a problem connecting units to modules because rain8 net modules have not yet been initialized
                ' A missing port entry is logged only for module type 0 and only with debug
                ' logging on; the result stays 0 either way.
                If sType = RTData.rtsModuleType(0) Then If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "Rain8 Module " & sUnit & " has not been assigned to a port")
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets InArea from the VALVE entries in the ZONES section. The value after the '=' is looked
    ''' up as a unit key when it is longer than three characters and as a DC otherwise, the same
    ''' rule used for WIRING. Values with no match are logged and skipped.
    ''' </summary>
    Private Sub UpdateInAreaDeviceAssociations()
        'now update the zone In Area property for each device and unit
        Dim i As Integer
        Dim valve As Int16
        Dim Settings() As String
        Dim m As Integer
        Dim sDevice As String
        Dim sDQ As String
        Try
            sDQ = Replace(GlobalData.hs.GetINISection("ZONES", "dalraTo.ini"), """", "")
            If sDQ <> "" Then
                Settings = Split(sDQ, vbNullChar)
                For m = 0 To Settings.Length - 1
                    If Settings(m) <> "" AndAlso Settings(m).Substring(0, 5).ToUpper = "VALVE" Then
                        i = InStr(Settings(m), "=")
                        If i > 0 Then
                            sDevice = Settings(m).Substring(i)
                            If sDevice <> "" Then
                                If sDevice.Length > 3 Then
                                    If GlobalData.Rain8UnitDictionary.ContainsKey(sDevice) Then
                                        ' InArea is the single character right after VALVE, read
                                        ' with Val. A key VALVE1_2 gives 1 and a non-digit there
                                        ' gives 0; because only one character is read, VALVE12_3
                                        ' also gives 1.
                                        valve = Val(Settings(m).Substring(5, 1))
                                        GlobalData.Rain8UnitDictionary(sDevice).InArea = valve
                                    Else
                                        Common.hsWritelogNoBlink("dalraTo", "UpdateInAreaDeviceAssociations " & sDevice & " is in zone list but not in Unit dictionary")
                                    End If
                                Else
                                    If GlobalData.Rain8DeviceDictionary.ContainsKey(sDevice) Then
                                        valve = Val(Settings(m).Substring(5, 1))
                                        GlobalData.Rain8DeviceDictionary(sDevice).InArea = valve
                                    Else
                                        Common.hsWritelogNoBlink("dalraTo", "UpdateInAreaDeviceAssociations " & sDevice & " is in zone list but not in Device dictionary")
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next m
            End If
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "UpdateInAreaDeviceAssociations", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites ZONES and WIRING keys made of a prefix and a flat number into prefix, group,
    ''' underscore and position. Each section is read whole, cleared, and each entry containing '='
    ''' is saved back: renamed if its prefix is recognised, unchanged otherwise. Entries with no '='
    ''' are not written back.
    ''' </summary>
    Public Sub RenameZoneGroup()
        Dim ltemp As Integer
        Dim lDevice, lValue, VDevice As String
        Dim Settings() As String
        Dim i, m, n As Integer
        Dim loc As Short
        Dim nPart As Short
        Dim sDQ As String
        Try
            sDQ = GlobalData.hs.GetINISection("ZONES", "dalraTo.ini")
            ' Any underscore in ZONES means the conversion has already run. Only ZONES is
            ' checked here; WIRING is checked the same way before it is rewritten.
            If InStr(sDQ, "_") > 0 Then Exit Sub 'only run once
            'remember to convert old dc codes to new
            GlobalData.hs.ClearINISection("ZONES", "dalraTo.ini")
            ' A section that is empty, or holds only '=', stays cleared.
            If sDQ <> "" And sDQ <> "=" Then
                Settings = Split(sDQ, vbNullChar)
                For i = 0 To Settings.Length - 1
                    lValue = Settings(i)
                    ltemp = InStr(Settings(i), "=")
                    m = 0
                    If ltemp > 0 Then
                        ' m is one more than the prefix length, so the number starts at index m -
                        ' 1; VALVE gives m = 6 and the number begins at index 5.
                        If Left(lValue, 8).ToUpper = "AUTOMINS" Then
                            m = 9
                        ElseIf Left(lValue, 10).ToUpper = "EFFICIENCY" Then
                            m = 11
                        ElseIf Left(lValue, 10).ToUpper = "MANUALMINS" Then
                            m = 11
                        ElseIf Left(lValue, 5).ToUpper = "VALVE" Then
                            m = 6
                        ElseIf Left(lValue, 4).ToUpper = "CROP" Then
                            m = 5
                        End If
                        If m <> 0 Then
                            ' The number runs from the end of the prefix up to the '='. For
                            ' VALVE14=x the '=' is at position 8, so Substring(5, 2) is 14, which
                            ' gives group 1, position 2, new key VALVE1_2 and value x.
                            VDevice = lValue.Substring(m - 1, ltemp - m)
                            'find new dc code
                            nPart = Int(Val(VDevice) / 12)
                            n = Val(VDevice) Mod 12
                            GlobalData.hs.SaveIniSetting("ZONES", lValue.Substring(0, m - 1) & CStr(nPart) & "_" & CStr(n), lValue.Substring(ltemp), "dalraTo.ini")
                        Else
                            ' Unrecognised keys are saved back under their old name, since the
                            ' section was cleared above.
                            GlobalData.hs.SaveIniSetting("ZONES", lValue.Substring(0, ltemp - 1), lValue.Substring(ltemp), "dalraTo.ini")
                        End If
                    End If
                Next i
            End If
            sDQ = GlobalData.hs.GetINISection("WIRING", "dalraTo.ini")
            ' If WIRING already has an underscore it is left in the file untouched and sDQ is
            ' emptied so the loop below is skipped; otherwise it is cleared before rewriting.
            If InStr(sDQ, "_") > 0 Then sDQ = "" Else GlobalData.hs.ClearINISection("WIRING", "dalraTo.ini")
            If sDQ <> "" And sDQ <> "=" Then
                Settings = Split(sDQ, vbNullChar)
                For i = 0 To Settings.Length - 1
                    lValue = Settings(i)
                    ltemp = InStr(Settings(i), "=")
                    m = 0
                    If ltemp > 0 Then
                        If Left(lValue, 9).ToUpper = "WIRECOLOR" Then
                            m = 10
                        ElseIf Left(lValue, 8).ToUpper = "WIRENAME" Then
                            m = 9
                        ElseIf Left(lValue, 5).ToUpper = "VALVE" Then
                            m = 6
                        End If
                        If m <> 0 Then
                            VDevice = lValue.Substring(m - 1, ltemp - m)
                            'find new dc code
                            loc = Int(Val(VDevice) / 8)
                            nPart = Val(VDevice) Mod 8
                            GlobalData.hs.SaveIniSetting("WIRING", lValue.Substring(0, m - 1) & CStr(loc) & "_" & CStr(nPart), lValue.Substring(ltemp), "dalraTo.ini")
                        Else
                            GlobalData.hs.SaveIniSetting("WIRING", lValue.Substring(0, ltemp - 1), lValue.Substring(ltemp), "dalraTo.ini")
                        End If
                    End If
                Next i
            End If
            ' This is reached only when ZONES was not already converted, because the early Exit
            ' Sub skips it.
            GlobalData.hs.FlushIniCache()
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "RenameZoneGroup", ex.Message)
        End Try
    End Sub
End Module
