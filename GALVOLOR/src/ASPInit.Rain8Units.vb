' Reconciles the plugin's valve records with the hardware that the RAIN8SETUP settings in
' dalraTo.ini enable. ValidateRain8UnitsGroup first gathers every enabled valve as a
' "version:unit:valve" key in valveCol, a case-insensitive set. It then rewrites the Rain8Units
' ini section and prunes GlobalData.Rain8UnitDictionary and Rain8DeviceDictionary down to those
' keys. Next it deletes host devices that no collection claims, and finally creates or repairs a
' device for each remaining key. HSCAPIValues stores each host device's on/off control values,
' AddValveDevice picks the house code for a new valve device, and NextZoneInSequence picks its
' display label. Every routine logs and swallows its own exceptions, so a failure partway keeps
' whatever changes were already made.
Imports System.Text

Partial Module ASPInit

    ''' <summary>
    ''' Runs in a fixed order: collect valve keys, sync the Rain8Units section, prune the unit and
    ''' device dictionaries, delete orphan host devices, then add or repair devices. Pruning must
    ''' come before the host sweep, because that sweep keeps a device only while its code is still
    ''' in Rain8DeviceDictionary.
    ''' </summary>
    Private Sub ValidateRain8UnitsGroup()

        '# =============================================================================
        '# Validate the Rain8Unit Devices
        '# =============================================================================
        Dim sTemp As String
        Dim iPos As Integer
        Dim iPos2 As Integer

        Dim rDeviceData As Rain8Device
        Dim rRain8Unit As Rain8Device
        Dim sAddress As String

        Dim sTempVersion As String
        Dim sTempUnit As String = ""
        Dim sTempValve As String = ""

        Dim sDC As String
        Dim sSaveDC As String

        Dim bUPB As Boolean
        Dim bRain8Net As Boolean
        Dim bHomeseer As Boolean
        Dim bEtherRain As Boolean
        ' Indexed by the module type number 1 to 3 read from each Rain8HcUc setting; element 0 is
        ' never read, since only values 1 to 3 reach the index.
        Dim bInit(3) As Boolean
        Dim bWiFi As Boolean
        Dim iModuleIndex As Short
        Dim iModuleCount As Short
        Dim fX10Temp As Integer

        Dim Hs3Devices As String()
        Dim Rain8Units As String()
        Dim sRoot As String = ""

        '# First build a collection of all the valve devices detected by the rain stick init or by 
        '# configuring each unit from the setup screen. 
        '# We will use this collection to remove or create the Homeseer device for each unit/valve.

        Dim valveCol As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        Dim sParts(5) As String
        Dim bValueChanged As Boolean

        Dim iAddress As Short

        Dim rKey As String

        Try

            ' Expert mode or a changed key turns on every hardware family. A standalone parent
            ' still suppresses host devices, because it has no host to hold them.
            If RTData.rtbExpertMode = True Or gKeyChanged = True Then
                bInit(1) = True
                bInit(2) = True
                bInit(3) = True
                bRain8Net = True
                bUPB = True
                bWiFi = True
                bEtherRain = True
                bHomeseer = If(RTData.rtbParentIsStandAlone, False, True)
            Else
                ' Each bInit slot pairs a Rain8HcUc setting value with its interview answer: 1
                ' with Hardware_Rain8Wireless, 2 with Hardware_Rain8X10 and 3 with
                ' Hardware_Rain8X102.
                bInit(2) = InterviewBoolean("Hardware_Rain8X10")
                bInit(3) = InterviewBoolean("Hardware_Rain8X102")
                bInit(1) = InterviewBoolean("Hardware_Rain8Wireless")
                bEtherRain = InterviewBoolean("Hardware_EtherRain")
                bRain8Net = InterviewBoolean("Hardware_Rain8Net")
                bWiFi = InterviewBoolean("Hardware_Rain8WiFi")
                bUPB = InterviewBoolean("Hardware_Rain8UPB")
                bHomeseer = InterviewBoolean("Hardware_Homeseer")
            End If

            '# Now add the devices found in the rain-stick or wireless initialization software
            '# or from the setup screen for the hardware unit
            For iAddress = Asc("A") To Asc("P")
                ' Each house code A to P has two modules of eight units, stored under keys such as
                ' Rain8HcUcA0 and Rain8HcUcA1.
                For iModuleIndex = 0 To 1
                    ' Val turns a missing or non-numeric setting into 0, which the range test
                    ' below skips.
                    iPos = Val(hs.GetIniSetting("RAIN8SETUP",
                                    "Rain8HcUc" & Chr(iAddress) & CStr(iModuleIndex), "0", "dalraTo.ini"))
                    If iPos >= 1 And iPos <= 3 Then
                        For iModuleCount = 1 To 8
                            ' Before the interview is complete, every configured module counts,
                            ' whatever the hardware answers say.
                            If bInit(iPos) = True Or gInterviewComplete = False Then

                                ' Unit numbers run 1 to 16 across the two modules; for example,
                                ' house C, module index 1 and count 3 give rtsModuleType(iPos) &
                                ' ":C:11".
                                sAddress = RTData.rtsModuleType(iPos) & ":" & Chr(iAddress) & ":" & _
                                    CStr(iModuleIndex * 8 + iModuleCount)
                                ' House code, module and count make a distinct key on each pass,
                                ' so this Add cannot collide within the loop; a duplicate Add
                                ' would throw straight to the Catch and end the whole validation.
                                valveCol.Add(sAddress, sAddress)

                            End If
                        Next iModuleCount
                    End If
                Next iModuleIndex

            Next iAddress


            If bUPB Or gInterviewComplete = False Then
                ' Each hardware family feeds its own ini list into valveCol through ExpandedUnits,
                ' tagged with a different final number: 5 here, 0 for the net units, 6 for
                ' EtherRain and 4 for host devices.
                ExpandedUnits(valveCol, hs.GetIniSetting("RAIN8SETUP", "Rain8UPBModules", "", "dalraTo.ini"), 5)

            End If

            If bRain8Net Or bWiFi Or gInterviewComplete = False Then
                'parse Rain8NetUnits setting 
                For iModuleIndex = 0 To RTData.rtiRain8NetMasterUbound
                    ' One Rain8NetUnits setting is read per master, up to rtiRain8NetMasterUbound;
                    ' double quotes are stripped before the list is expanded.
                    ExpandedUnits(valveCol,
                            Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8NetUnits",
                                iModuleIndex),
                                gRain8NetUnitsDefault, "dalraTo.ini"), Chr(34), ""), 0)

                Next iModuleIndex

            End If

            If bEtherRain Or gInterviewComplete = False Then
                ' Double quotes are stripped before Val, so a quoted count such as "3" still reads
                ' as 3.
                iModuleCount = Val(Replace(hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "0", "dalraTo.ini"), Chr(34), ""))

                ' Builds the list 1..n; for example, EtherRainModules = 3 gives "1,2,3".
                If iModuleCount > 0 Then
                    sTemp = ""
                    For iModuleIndex = 0 To iModuleCount - 1

                        If sTemp <> "" Then
                            sTemp &= ","
                        End If
                        sTemp &= CStr(iModuleIndex + 1)

                    Next iModuleIndex

                    ExpandedUnits(valveCol, sTemp, 6)

                End If

            End If

            If bHomeseer Then
                If HS3 Then
                    ' Recreated on every run, so control values recorded by an earlier validation
                    ' never collide with this run's Adds in HSCAPIValues.
                    RTData.HS3DeviceControlDictionary = New Dictionary(Of String, Integer())(StringComparer.CurrentCultureIgnoreCase)
                    ' iPos2 only takes marker values through this block and is not read until the
                    ' Rain8Units loop below reuses it as its index.
                    iPos2 = 20
                    For fX10Temp = Asc("A") To Asc("P")
                        ' The setting is compared as text, so only a stored value of exactly "2"
                        ' enables this block.
                        Select Case hs.GetIniSetting("RAIN8SETUP", "X10INTERFACEOPTION", "0", "dalraTo.ini")

                            Case 2.ToString 'extended X10 set in config
                                iPos2 = 370
                                For iModuleIndex = 0 To 1
                                    iPos2 = 390
                                    sDC = "Rain8HcUc_" & Chr(iAddress) & CStr(iModuleIndex)
                                    iPos2 = 400
                                    ' Only modules whose stored type is 2 or 3 get unit-level
                                    ' control values.
                                    sTemp = hs.GetIniSetting("RAIN8SETUP", "Rain8HcUc" & Chr(fX10Temp) & CStr(iModuleIndex), "0", "dalraTo.ini")
                                    iPos2 = 410
                                    If sTemp = "2" Or sTemp = "3" Then
                                        ' Module index 0 covers units 1 to 8 and index 1 covers
                                        ' units 9 to 16; for example, house B with module 1 yields
                                        ' codes B9 to B16.
                                        For iModuleCount = iModuleIndex * 8 + 1 To iModuleIndex * 8 + 8

                                            ' Each unit code such as "B9" is registered with the
                                            ' labels Off and On, looked up in HSCAPIValues.
                                            sSaveDC = CStr(Chr(fX10Temp)) & CStr(iModuleCount)                                    'relay1 
                                            HSCAPIValues(sSaveDC, "Off,On")

                                        Next iModuleCount
                                    End If
                                Next iModuleIndex

                        End Select

                    Next fX10Temp


                    iPos2 = 60


                    '' Add all rain8 related Hs3 devices that have been configured to work with
                    'Rain8 -- primarily include the sensor devices

                    sTemp = hs.GetINISection("HS3DEVICES", "dalraTo.ini")
                    Dim builder As New StringBuilder

                    iPos2 = 70
                    ' An empty section, or one holding only "=", is treated as having no
                    ' configured devices.
                    If sTemp <> "" And sTemp <> "=" Then

                        iPos2 = 80
                        ' The section text arrives as key=value entries separated by null
                        ' characters.
                        Hs3Devices = Split(sTemp, vbNullChar)

                        iPos2 = 90
                        For iPos = 0 To Hs3Devices.Length - 1

                            iPos2 = 100
                            If Hs3Devices(iPos) <> "=," Then
                                ' The part before "=" is the host device code and the part after
                                ' is its comma-separated pair of control labels.
                                Rain8Units = Split(Hs3Devices(iPos), "=")
                                If Rain8Units.Length > 1 Then

                                    ' Each code is prefixed with a comma, so the joined list
                                    ' starts with one extra comma that is cut off below.
                                    builder.Append(",")
                                    builder.Append(Rain8Units(0))

                                    HSCAPIValues(Rain8Units(0), Rain8Units(1))
                                End If
                            End If
                        Next iPos

                        sTemp = builder.ToString

                        If sTemp <> "" Then
                            'remove leading comma
                            sTemp = sTemp.Substring(1)
                            ExpandedUnits(valveCol, sTemp, 4)

                        End If
                        builder = Nothing
                        iPos2 = 310

                    End If

                Else
                    ' Without HS3, host devices come from the flat HomeseerDevices list and no
                    ' control values are recorded.
                    ExpandedUnits(valveCol, hs.GetIniSetting("RAIN8SETUP", "HomeseerDevices", "", "dalraTo.ini"), 4)
                End If
            End If

            '# Check to see if the Rain8Units section has been customized by the User with a label for a HC and UC
            sTemp = Replace(hs.GetINISection("Rain8Units", "dalraTo.ini"), Chr(34), "")

            '# save the rain8units entry for later use before removing
            Dim ini As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

            ' Copies the existing Rain8Units entries, keyed by the text before "="; an entry
            ' without "=" is keyed by its whole text, and a repeated key would throw into the
            ' Catch.
            If sTemp <> "" Then
                Rain8Units = Split(sTemp, vbNullChar)

                For iPos2 = 0 To Rain8Units.Length - 1
                    sParts = Split(Rain8Units(iPos2), "=")

                    ini.Add(sParts(0), Rain8Units(iPos2))

                Next iPos2

            End If

            '# Now validate the Rain8Unit entries
            'remove it, we will rewrite it as the device is verified

            For Each rKey In valveCol.Keys
                ' Only valves that already have a unit record are written; new valves get their
                ' ini entry on a later run, after a record exists.
                If GlobalData.Rain8UnitDictionary.ContainsKey(rKey) Then
                    rRain8Unit = GlobalData.Rain8UnitDictionary(rKey)

                    ' Matched entries are removed from ini, so ini ends up holding only entries
                    ' that belong to no current valve.
                    If ini.ContainsKey(rKey) Then
                        ini.Remove(rKey)
                    Else
                        '# rewrite the entry to rain8Units file
                        hs.SaveIniSetting("Rain8Units", rKey, rRain8Unit.DC & "," & CStr(rRain8Unit.TimeOut) & "," & CStr(rRain8Unit.Pump), "dalraTo.ini")
                    End If

                    rRain8Unit = Nothing

                End If
            Next rKey

            ' Leftover entries mean stale data, so the section is cleared and rebuilt with only
            ' the currently valid valves.
            If ini.Count > 0 Then
                hs.ClearINISection("Rain8Units", "dalraTo.ini")

                For Each rKey In valveCol.Keys
                    If GlobalData.Rain8UnitDictionary.ContainsKey(rKey) Then

                        rRain8Unit = GlobalData.Rain8UnitDictionary(rKey)

                        hs.SaveIniSetting("Rain8Units", rKey, rRain8Unit.DC & "," & CStr(rRain8Unit.TimeOut) & "," & CStr(rRain8Unit.Pump), "dalraTo.ini")

                        rRain8Unit = Nothing
                    End If
                Next rKey
            End If

            ini = Nothing

            bValueChanged = True

            ' A Dictionary cannot be changed during its own For Each, so each removal exits the
            ' loop and the scan starts over until a full pass removes nothing.
            Do While bValueChanged
                bValueChanged = False

                If GlobalData.Rain8UnitDictionary.Count > 0 Then
                    '# Sensor, Pump, Master Valve collection check
                    For Each rKey In GlobalData.Rain8UnitDictionary.Keys()
                        If Not valveCol.ContainsKey(rKey) Then
                            If RTData.rtbDebugLog = True Then
                                hsWritelog("dalraTo Debug", _
                                   "ValidateRain8UnitsGroup Remove " & rKey & " from Rain8UnitDictionary")
                            End If
                            GlobalData.Rain8UnitDictionary.Remove(rKey)

                            bValueChanged = True
                            Exit For
                        End If
                    Next rKey
                End If

            Loop

            'Delete Duplicated Sensors

            Dim oRain8DevDict As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

            bValueChanged = True

            ' Same restart-after-removal pattern; oRain8DevDict is cleared on each pass because
            ' the scan starts from the first device again.
            Do While bValueChanged
                bValueChanged = False
                oRain8DevDict.Clear()

                For Each oRain8Dev As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8DeviceDictionary

                    rDeviceData = oRain8Dev.Value

                    With rDeviceData
                        sTempVersion = .Version
                        sTempUnit = .Unit
                        sTempValve = .Valve

                        ' Devices are matched by version:unit:valve, the same shape as the
                        ' valveCol keys.
                        rKey = sTempVersion & ":" & sTempUnit & ":" & sTempValve

                    End With
                    ' When two devices share a key, the one met first in enumeration order is kept
                    ' and the later one is removed.
                    If oRain8DevDict.ContainsKey(rKey) Then
                        If RTData.rtbDebugLog = True Then
                            hsWritelog("dalraTo Debug", _
                               "ValidateRain8UnitsGroup Remove " & oRain8Dev.Key & " from Rain8DeviceDictionary")
                        End If
                        GlobalData.Rain8DeviceDictionary.Remove(oRain8Dev.Key)
                        bValueChanged = True
                        Exit For
                    Else

                        '# Sensor, Pump, Master Valve collection check
                        If Not valveCol.ContainsKey(rKey) Then
                            If RTData.rtbDebugLog = True Then
                                hsWritelog("dalraTo Debug", _
                                   "ValidateRain8UnitsGroup Remove " & oRain8Dev.Key & " from Rain8DeviceDictionary2")
                            End If
                            GlobalData.Rain8DeviceDictionary.Remove(oRain8Dev.Key)
                            bValueChanged = True
                            Exit For
                        Else
                            oRain8DevDict.Add(rKey, oRain8Dev.Key)
                        End If

                    End If

                Next oRain8Dev

            Loop

            rRain8Unit = Nothing

            ' A standalone parent has no host device list, so the device sweep and the creation
            ' step are skipped.
            If RTData.rtbParentIsStandAlone = False Then
                Dim oDevices As Dictionary(Of String, Device) = hs.Devices

                '#  Remove old devices no longer in the Rain8TXX collection lists
                Dim bRtn As Boolean

                bValueChanged = True
                Do While bValueChanged
                    bValueChanged = False

                    For Each oDev As KeyValuePair(Of String, Device) In oDevices
                        bRtn = False
                        sDC = oDev.Key
                        If sDC <> "" Then
                            ' Codes are compared in upper case, and any code whose first letter is
                            ' one of the plugin's own house codes is always kept.
                            sDC = sDC.ToUpper

                            If sDC.Substring(0, 1) = RTData.rtsHouseCode _
                            Or sDC.Substring(0, 1) = RTData.rtsHouseCode2 Then
                                bRtn = True
                            Else

                                ' Outside those house codes, a device survives only if a plugin
                                ' collection or one of the special device codes claims it.
                                If GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                                    bRtn = True
                                ElseIf GlobalData.InternalSensorCollection.ContainsKey(sDC) Then
                                    bRtn = True
                                ElseIf RTData.rtoBSCDeviceDictionary.ContainsKey(sDC) Then
                                    bRtn = True
                                ElseIf sDC = RTData.rtsSeasonalDeviceCode Or sDC = RTData.rtsOverrideDeviceCode Or sDC = RTData.rtsDontVirtualDevice Or sDC = RTData.rtsValveProtectDevice Then
                                    bRtn = True
                                ElseIf RTData.rtoAliasDictionary.ContainsKey(sDC) Then
                                    bRtn = True

                                End If
                            End If

                            If bRtn = False Then
                                'delete the ScriptName from Homeseer DIB
                                'and delete from device SQL Table
                                hs.DeleteDevice(oDev.Value.ref)
                                DeleteDeviceFromDB(sDC)
                                ' The host's DeleteDevice leaves this cache as it is; without the
                                ' Remove the loop finds the same device again, for ever.
                                oDevices.Remove(oDev.Key)
                                ' Restarts the sweep, because oDevices has just been changed
                                ' inside its own For Each.
                                bValueChanged = True
                                Exit For
                            End If
                        End If

                    Next oDev


                Loop

                ' Runs after pruning, so every valveCol key either gains a new record or has its
                ' existing one repaired.
                For Each rKey In valveCol.Keys

                    If GlobalData.Rain8UnitDictionary.ContainsKey(rKey) = False Then
                        '# The valve key has no definition yet
                        sDC = AddValveDevice(rKey)

                        ' AddValveDevice returns an empty code for a malformed key or a failed
                        ' creation; such a key gets no record on this run.
                        If sDC <> "" Then
                            'a Sensor
                            sParts = Split(rKey, ":")

                            If sParts.Length - 1 = 2 Then

                                sTempVersion = sParts(0)
                                sTempUnit = sParts(1)
                                sTempValve = sParts(2)

                                rRain8Unit = New Rain8Device

                                With rRain8Unit
                                    .DC = sDC
                                    ' New valves start with a 60 timeout and no pump.
                                    .TimeOut = 60
                                    ' Called before this device is added, so the label counts only
                                    ' zones that already exist.
                                    .DisplayDC = NextZoneInSequence(sDC)
                                    .Version = sTempVersion
                                    .Unit = sTempUnit
                                    .Valve = sTempValve
                                    .Pump = False
                                    .index = SetModuleIndex(sTempVersion, sTempUnit)

                                End With

                                ' The same record is stored under the valve key and under the
                                ' device code.
                                GlobalData.Rain8UnitDictionary.Add(rKey, rRain8Unit)

                                GlobalData.Rain8DeviceDictionary.Add(sDC, rRain8Unit)

                            End If
                        End If

                    Else
                        '# We have a sensor device dictionary record
                        '# get the record and update (may not be convered when devices were removed using ACUPARTs)
                        rRain8Unit = GlobalData.Rain8UnitDictionary(rKey)


                        sDC = rRain8Unit.DC

                        ' A record without a code gets a fresh device, as a new valve would.
                        If sDC = "" Then
                            sDC = AddValveDevice(rKey)

                        ElseIf hs.DeviceExists(sDC) = -1 Then
                            'the Homeseer ScriptName was deleted so recreate it
                            If rRain8Unit.Version = RTData.rtsModuleType(0) Or rRain8Unit.Version = RTData.rtsModuleType(5) Or rRain8Unit.Version = RTData.rtsModuleType(6) Then
                                ' Uses the same root rule as AddValveDevice: module types 0, 5 and
                                ' 6 use the "Rain8" root.
                                sRoot = "Rain8"
                            Else
                                sRoot = ""
                            End If

                            ' Recreates the device at its old house letter and number; for
                            ' example, "R12" asks for house "R" and number 12.
                            sDC = UseNextVirtualDevice(sDC.Substring(0, 1), "Rain8", rRain8Unit.Version & "_Unit_" & rRain8Unit.Unit & "_Valve " & rRain8Unit.Valve, Val(sDC.Substring(1)), 99, sRoot)

                        End If

                        rRain8Unit.DC = sDC

                        ' Adds the record back under its current code if it is missing from the
                        ' device dictionary.
                        If GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) = False Then
                            'device was missing from the rain8 collection list
                            'so add it back in
                            GlobalData.Rain8DeviceDictionary.Add(sDC, rRain8Unit)

                        End If

                    End If

                Next rKey

            End If

            valveCol = Nothing

            oRain8DevDict = Nothing

            rRain8Unit = Nothing

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ValidateRain8UnitsGroup", ex.Message)


        End Try

    End Sub
    ''' <summary>
    ''' Finds the control values whose labels match the two names in sValues, such as "Off,On",
    ''' among the device's CAPI controls. It stores them as a two-element array under sDC; for
    ''' example, controls Off=0 and On=255 give {0, 255}.
    ''' </summary>
    Private Sub HSCAPIValues(ByVal sDC As String, ByVal sValues As String)
        Dim iPos As Integer
        Dim sList As String()
        Dim iChanges(1) As Integer
        Dim found As Boolean

        Dim status As Integer
        Dim StatusControls As Object()
        Dim oStatus As Object

        Try
            sList = Split(sValues, ",")

            ' Anything other than exactly two labels falls back to 0 and 100 without querying the
            ' device.
            If sList.Length = 2 Then

                status = oHS.DeviceExistsCode(sDC)

                ' A code below zero is treated as no such device.
                If status > -1 Then
                    StatusControls = oHS.CAPIGetControl(status)

                    If StatusControls.Length > 0 Then

                        For iPos = 0 To 1
                            found = False
                            For Each oStatus In StatusControls
                                ' Controls are late-bound objects, so Label and ControlValue are
                                ' resolved only at run time.
                                If oStatus.Label = sList(iPos) Then
                                    iChanges(iPos) = oStatus.ControlValue
                                    found = True
                                    Exit For
                                End If
                            Next
                            If found = False Then
                                hsWritelog("dalraTo", "On/Off control not found for device " & sDC)
                                ' A missing label falls back to its position: 0 for the first
                                ' label and 1 for the second.
                                iChanges(iPos) = iPos
                            End If
                        Next iPos
                    Else
                        hsWritelog("dalraTo", "CAPI definition not found for device " & sDC)
                        iChanges(0) = 0
                        iChanges(1) = 100
                    End If
                Else
                    hsWritelog("dalraTo", "Reference not found for device " & sDC)
                    iChanges(0) = 0
                    iChanges(1) = 100
                End If
            Else
                hsWritelog("dalraTo", "On/Off control definition in ini file not found for device " & sDC)
                iChanges(0) = 0
                iChanges(1) = 100
            End If

            ' A code already added on this run makes Add throw; the Catch then logs the error, and
            ' InitDeviceStatus is not called.
            RTData.HS3DeviceControlDictionary.Add(sDC, iChanges)

            hs.InitDeviceStatus(sDC)

        Catch ex As Exception
            hsWritelogEx("dalraTo", "HSCAPIValues", ex.Message)


        End Try

    End Sub

    ''' <summary>
    ''' A standalone parent gets its code back unchanged, and with zone labels off it gets the
    ''' HTML-encoded code. Otherwise it returns "Z" plus one more than the highest number found
    ''' after the first character of any display code.
    ''' </summary>
    Public Function NextZoneInSequence(ByVal sDC As String) As String
        Dim iPos1 As Integer
        Dim iPos3 As Integer
        Dim sTempDC As String
        Dim sValue As String

        Try
            If RTData.rtbParentIsStandAlone Then
                NextZoneInSequence = sDC
                Exit Function
            End If


            If gZoneLabel = False Then
                NextZoneInSequence = EncodeHTML(sDC)
                Exit Function
            End If

            '#--------------------------------------------------------
            '# Routine to derive the next DC in sequence
            '# using the display name 
            '# if it is in the form of Z999 or 999 where the number
            '# represents the next number in the sequence.

            'find the highest zone currently used

            iPos1 = 0

            For Each oRain8device As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8DeviceDictionary
                sTempDC = oRain8device.Value.DisplayDC

                If sTempDC.Length > 1 Then
                    ' The first character is skipped whatever it is, and Val stops at the first
                    ' non-digit; for example, "Z10", "A5" and "Z3b" give 10, 5 and 3, so the
                    ' result is "Z11".
                    iPos3 = CInt(Val(sTempDC.Substring(1)))
                    If iPos3 > iPos1 Then
                        iPos1 = iPos3
                    End If
                End If

            Next oRain8device

            ' With no devices, or no numbered display codes, the result is "Z1".
            sValue = "Z" & CStr(iPos1 + 1)

            NextZoneInSequence = sValue

        Catch ex As Exception
            hsWritelogEx("dalraTo", "NextZoneInSequence", ex.Message)

            NextZoneInSequence = sDC

        End Try
    End Function

    ''' <summary>
    ''' Builds a host device for a "version:unit:valve" key, using the valve number as the device
    ''' number and "Rain8_Unit_&lt;unit&gt;_Valve &lt;valve&gt;" as its name.
    ''' </summary>
    Private Function AddValveDevice(ByVal sKey As String) As String
        Dim sDC As String
        Dim sParts As String()
        Dim sVersion As String
        Dim sUnit As String
        Dim sValve As String
        Dim sRoot As String

        Try


            sParts = Split(sKey, ":")

            ' Only keys with exactly three parts are handled; any other key returns an empty code.
            If sParts.Length - 1 = 2 Then

                'a Sensor
                sVersion = sParts(0)
                sUnit = sParts(1)
                sValve = sParts(2)

                '#Rain8 board
                If sVersion = RTData.rtsModuleType(4) Then
                    'rain8slavex10
                    sDC = sUnit
                    sRoot = ""
                ElseIf sVersion = RTData.rtsModuleType(0) Or sVersion = RTData.rtsModuleType(5) _
                    Or sVersion = RTData.rtsModuleType(6) Then
                    ' Module types 0, 5 and 6 all go under the plugin's own Rain8 house code, with
                    ' the "Rain8" root.
                    sDC = RTData.rtsRain8HouseCode
                    sRoot = "Rain8"
                Else
                    sDC = sUnit
                    sRoot = ""
                End If

                ' Val turns a non-numeric valve into 0, and CShort throws past 32767, which the
                ' Catch turns into an empty code.
                AddValveDevice = UseNextVirtualDevice(sDC, "Rain8", "Rain8_Unit_" & sUnit & "_Valve " & sValve, CShort(Val(sValve)), 99, sRoot)
                Exit Function
            End If

            AddValveDevice = ""

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddValveDevice", ex.Message)

            AddValveDevice = ""

        End Try
    End Function


End Module
