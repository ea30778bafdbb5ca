' Takes the values posted in a web request (read through hsForm) and writes them into the
' RAIN8SETUP, Rain8Units and HS3DEVICES sections of dalraTo.ini, while keeping the in-memory
' Rain8UnitDictionary and Rain8DeviceDictionary in step. AcceptRain8NetSelection first calls
' RemoveDeletedUnits for each master flagged for deletion, which compares the stored unit list
' with the posted one before the posted one is saved; it then adds runtime units for new
' addresses. Units are keyed as model:unit:zone with zones 1 to 8, and only zone 1 is checked to
' decide whether a unit already exists. EtherRain, house code, HomeSeer device and
' Rain8X102ConfigUsed settings each have their own Accept method. Most of them log exceptions
' under their own name, so a failure part way through leaves the earlier settings already written.
Option Strict Off
Option Explicit On
Imports System.IO.Ports
Partial Module Rain8ASP 

    ''' <summary>
    ''' Brings the Rain8Units section and the runtime dictionaries into line with a master's posted
    ''' unit list. Entries for other models are kept as they are. Entries for this model are
    ''' re-saved only for units still in the list, and units dropped from the list lose all eight
    ''' zones from memory.
    ''' </summary>
    Private Sub RemoveDeletedUnits(ByVal sIniKey As String, ByVal iIndex As Short, ByVal sIniDefault As String, ByVal sModel As String, ByVal oRequest As Object)
        ' As a local, this is always False on entry, so the section rebuild below runs exactly
        ' once per call.
        Dim lFirstTime As Boolean
        Dim iStart As Short
        Dim iStop As Short
        Dim sValue As String
        Dim sKey As String
        Dim lPort As Integer
        Dim sCom() As String
        Dim sUnitArray() As String
        Dim sKeyValue As String()
        Dim sListOfUnits As List(Of String)
        Dim sDeviceId As String
        Dim sTempkey As String
        Dim sTempvalue As String
        Dim sDC As String
        Dim oUnitDictionary As Dictionary(Of String, String)

        Try
            oUnitDictionary = Nothing 'make it empty if it contains something
            sKey = Rain8Key(sIniKey, iIndex) 'get key per rain8
            ' AcceptRain8NetSelection stores the list wrapped in quotes, so they are removed here
            ' to compare it with the raw posted text.
            sValue = Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", sKey, sIniDefault, "dalraTo.ini"), Chr(34), "") 'strip off quotes
            ' When the posted list equals the stored one nothing is touched, so an unchanged
            ' master keeps its INI entries and runtime units.
            sTempvalue = hsForm(oRequest, sKey) 'gets key from browser element
            'user updated a master with the total number of units
            If sValue <> sTempvalue Then
                If lFirstTime = False Then
                    lFirstTime = True
                    sListOfUnits = New List(Of String)
                    oUnitDictionary = New Dictionary(Of String, String)
                    sDeviceId = "," 'comma delimited for comparison
                    'gets all the units from the ini in that section (master units)
                    sTempkey = GlobalData.hs.GetINISection("Rain8Units", "dalraTo.ini")
                    If sTempkey <> "" Then
                        'splits the section into its key=value entries
                        sUnitArray = Split(sTempkey, Chr(0))
                        ' Each section entry has the form model:unit:zone=value, and the entries
                        ' come out of GetINISection separated by Chr(0).
                        For lPort = 0 To sUnitArray.Length - 1
                            If (sUnitArray(lPort) <> "") Then
                                'key values for the unit, parameter 0 = model
                                sKeyValue = Split(sUnitArray(lPort), ":")
                                ' Only entries that split into exactly three colon parts are
                                ' sorted. Any other entry is neither kept nor reserved, so the
                                ' clear below drops it.
                                If sKeyValue.Length - 1 = 2 Then
                                    'see if the ini file key value matches the run time configuration
                                    If sKeyValue(0).ToUpper <> sModel Then
                                        'no match  then write only the runtime configuration devices
                                        sListOfUnits.Add(sUnitArray(lPort))
                                    Else
                                        ' The reserve is keyed by the text before "=", matching
                                        ' the keys composed later. Only the INI side is
                                        ' upper-cased, so sModel must already be upper case to
                                        ' match. A duplicate key makes Add throw, which the outer
                                        ' Catch logs.
                                        sKeyValue = Split(sUnitArray(lPort), "=")
                                        'keep these in reserve incase a unit was added.
                                        oUnitDictionary.Add(sKeyValue(0), sUnitArray(lPort))
                                    End If
                                End If
                            End If
                        Next
                    End If
                    'empty the key
                    GlobalData.hs.ClearINISection("Rain8Units", "dalraTo.ini")
                    'write only the runtime configuration devices into the configuration file
                    For Each sDeviceId In sListOfUnits
                        ' The section was cleared just above, so only other models' entries exist
                        ' until the pass below re-adds the surviving units of this model.
                        sKeyValue = Split(sDeviceId, "=")
                        GlobalData.hs.SaveIniSetting("Rain8Units", sKeyValue(0), sKeyValue(1), "dalraTo.ini")
                    Next
                End If
                'parse out the stored value with each unit separated with comma's
                sKeyValue = Split(Replace(sValue, " ", ""), ",")
                ' Worked example: stored "3, 5" and posted "3" give sDeviceId ",3,". Unit 3 is
                ' found and re-saved, while unit 5 is not found and its zones 5:1 to 5:8 are
                ' removed. The surrounding commas stop "3" from matching inside "13".
                sDeviceId = "," & Replace(sTempvalue, " ", "") & ","
                For iStart = 0 To sKeyValue.Length - 1
                    ' InStr returns 0 when this stored entry does not occur in sDeviceId; that
                    ' case drops all eight zones of the unit from memory.
                    If InStr(sDeviceId, "," & sKeyValue(iStart) & ",") = 0 Then
                        For iStop = 1 To 8
                            ' With Option Strict Off the Short zone number is converted to text,
                            ' giving keys such as model:5:3.
                            sCom = New String() {sModel, ":", sKeyValue(iStart), ":", iStop} 'compose the key
                            sKey = String.Concat(sCom)
                            If GlobalData.Rain8UnitDictionary.ContainsKey(sKey) = True Then
                                'get the physical address of the device
                                sDC = GlobalData.Rain8UnitDictionary.Item(sKey).DC
                                If (RTData.rtbDebugLog = True) Then
                                    Common.hsWritelog("dalraTo Debug", "RemoveDeletedUnits DC=" + sDC + ", Key=" + sKey)
                                End If
                                'remove both keys from the dictionary if there
                                GlobalData.Rain8UnitDictionary.Remove(sKey)
                                ' The device dictionary is keyed by the unit's DC address rather
                                ' than the composed key, so the DC is read before the unit entry
                                ' is removed.
                                If GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) = True Then GlobalData.Rain8DeviceDictionary.Remove(sDC)
                            End If
                        Next
                    Else
                        For iStop = 1 To 8
                            Try
                                sCom = New String() {sModel, ":", sKeyValue(iStart), ":", iStop} 'compose the key
                                sKey = String.Concat(sCom)
                                ' A zone with no reserved entry makes Item throw
                                ' KeyNotFoundException. It is swallowed here so that only that
                                ' zone is skipped.
                                GlobalData.hs.SaveIniSetting("Rain8Units", sKey, oUnitDictionary.Item(sKey), "dalraTo.ini")
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Next
            End If
            sListOfUnits = Nothing
            oUnitDictionary = Nothing
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "RemoveDeletedUnits", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves each Rain8 net master's posted unit list and creates runtime units for addresses not
    ''' yet known.
    ''' </summary>
    Public Sub AcceptRain8NetSelection(ByVal oRequest As Object)
        
        Dim lCount As Integer
        Dim sValue As String
        Dim iDC As Short
        Dim sDC() As String
        Dim sKey As String
        Dim iMaster As Short
        Dim iStart As Short

        Try
            bIniCleared = False
            ' The deletion pass must run before the loop below overwrites the stored list.
            ' Otherwise RemoveDeletedUnits would see no difference and remove nothing.
            For iMaster = 0 To RTData.rtiRain8NetMasterUbound
                sKey = Rain8Key("Rain8NetUnitDelete", iMaster)
                sValue = hsForm(oRequest, sKey)
                If sValue <> "" Then
                    RemoveDeletedUnits("Rain8NetUnits", iMaster, GlobalData.gRain8NetUnitsDefault, RTData.rtsModuleType(0), oRequest)
                End If
            Next
            For iStart = 0 To RTData.rtiRain8NetMasterUbound
                sKey = Rain8Key("Rain8NetUnits", iStart)
                sValue = hsForm(oRequest, sKey)
                ' Saved even when empty, so clearing the field clears the stored list.
                GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & sValue & Chr(34), "dalraTo.ini")
                If sValue <> "" Then
                    sDC = Split(sValue, ",")
                    For lCount = 0 To sDC.Length - 1
                        ' Val takes the leading number and gives 0 for non-numeric text. For
                        ' "3,abc,300", only 3 passes the 1 to 254 test below. A value beyond the
                        ' Short range throws, and the outer Catch then skips the remaining
                        ' masters.
                        iDC = CShort((Val(sDC(lCount))))
                        If iDC > 0 And iDC < 255 Then
                            ' Zone 1 stands in for the whole unit, so AddRain8NetUnit is called
                            ' only when that zone is absent.
                            sKey = RTData.rtsModuleType(0) & ":" & CShort(iDC) & ":" & "1"
                            If GlobalData.Rain8UnitDictionary.ContainsKey(sKey) = False Then
                                AddRain8NetUnit(iStart, iDC)
                            End If
                        End If
                    Next

                End If
                ' Reset device and delay fields are read and saved only when rtiVersion is
                ' non-zero; otherwise the stored values stay.
                If RTData.rtiVersion <> 0 Then
                    sKey = Rain8Key("Rain8ResetDevice", iStart)
                    sValue = hsForm(oRequest, sKey)
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & sValue & Chr(34), "dalraTo.ini")
                    sKey = Rain8Key("Rain8ResetDelay", iStart)
                    sValue = hsForm(oRequest, sKey)
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & sValue & Chr(34), "dalraTo.ini")
                End If
            Next
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AcceptRain8NetSelection", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Saves the Rain8 house code mode for each half of house codes A to P. Under HS3, it also
    ''' creates any missing devices for that half's unit codes.
    ''' </summary>
    Public Sub AcceptRain8HcUcSelection(ByVal oRequest As Object)
        
        Dim iRed As Short
        Dim iGrn As Short
        Dim sTheKey As String
        Dim sTempValue As String
        Dim iCount As Integer
        Dim lDevice As Integer
        Dim sDevice As String
        Dim oVsp As Object

        Try
            ' Chr(65) to Chr(80) are the letters A to P. Each letter has two halves, 0 and 1,
            ' giving form keys such as Rain8HcUc_A0.
            For iRed = 65 To 80
                For iGrn = 0 To 1
                    sTheKey = "Rain8HcUc_" & CStr(Chr(iRed)) & CStr(iGrn)
                    sTempValue = hsForm(oRequest, sTheKey)
                    ' Only the values 1, 2 or 3 are saved, under a key without the underscore. Any
                    ' other posted value leaves the stored setting unchanged and creates no
                    ' devices.
                    If (sTempValue = CStr(1)) Or (sTempValue = CStr(2)) Or (sTempValue = CStr(3)) Then
                        GlobalData.hs.SaveIniSetting("RAIN8SETUP", "Rain8HcUc" & CStr(Chr(iRed)) & CStr(iGrn), sTempValue, "dalraTo.ini")
                        If (GlobalData.HS3 = True) Then
                            ' Half 0 covers unit codes 1 to 8 and half 1 covers 9 to 16, so A1
                            ' gives devices A9 to A16.
                            For iCount = CInt(iGrn * 8 + 1) To CInt(iGrn * 8 + 8)
                                sDevice = CStr(Chr(iRed)) & CStr(iCount)
                                If (GlobalData.hs.DeviceExists(sDevice) >= 0) Then
                                    Continue For
                                End If
                                ' Only devices that DeviceExists reports as absent reach this
                                ' call, and the returned name is looked up again because creation
                                ' may not succeed.
                                sDevice = UseNextVirtualDevice(CStr(Chr(iRed)), "X10", sDevice, CShort(iCount), 99, "")
                                lDevice = GlobalData.hs.DeviceExists(sDevice)
                                If (lDevice > -1) Then
                                    oVsp = GlobalData.hs.GetDevice(lDevice)
                                    ' Configures each newly created device with OFF, ON and FAIL
                                    ' value/status pairs.
                                    GlobalData.oHS.Device_Misc_Set(oVsp) = 256
                                    GlobalData.oHS.DeviceVSP_Add(lDevice, "OFF", 3, 3, True)
                                    GlobalData.oHS.DeviceVSP_Add(lDevice, "ON", 2, 3, True)
                                    GlobalData.oHS.DeviceVSP_Add(lDevice, "FAIL", 17, 1, True)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AcceptRain8HcUcSelection", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the Rain8 net master count and poll option exactly as posted, unquoted and without
    ''' error handling.
    ''' </summary>
    Public Sub AcceptRain8MasterCount(ByVal oRequest As Object)
        
        GlobalData.hs.SaveIniSetting("RAIN8SETUP", "Rain8NetMasterModules", hsForm(oRequest, "Rain8NetMasterModules"), "dalraTo.ini")
        GlobalData.hs.SaveIniSetting("RAIN8SETUP", "Rain8NetPollOption", hsForm(oRequest, "Rain8NetPollOption"), "dalraTo.ini")
    End Sub

    ''' <summary>
    ''' Saves each EtherRain master's connection settings, ensures a runtime unit exists for each
    ''' configured master, and stores the password and global EtherRain options.
    ''' </summary>
    Public Sub AcceptEtherMasterCount(ByVal oRequest As Object)
        
        Dim iEther As Short
        Dim sKey As String
        Dim sPassword As String
        Dim sValue As String
        Dim sName As String
        Try
            bIniCleared = False
            For iEther = 0 To RTData.rtiEtherRainMasterUbound
                ' The branch follows the runtime flag, while the posted EtherRainByIP is saved
                ' only at the end. A change of mode therefore applies to the next save.
                If RTData.rtbEtherRainByIP = True Then
                    sKey = Rain8Key("EtherPort", iEther)
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & hsForm(oRequest, sKey) & Chr(34), "dalraTo.ini")

                    sKey = Rain8Key("EtherName", iEther)
                    ' In IP mode the name is not read from the form; the value held in gEtherName
                    ' is written back instead.
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & GlobalData.gEtherName(iEther) & Chr(34), "dalraTo.ini")

                    sKey = Rain8Key("EtherIP", iEther)
                    sValue = hsForm(oRequest, sKey)
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & sValue & Chr(34), "dalraTo.ini")
                    If sValue <> "" Then
                        ' EtherRain units are numbered from 1, so master 0 is checked as unit 1
                        ' zone 1.
                        sValue = RTData.rtsModuleType(6) & ":" & CStr(iEther + 1) & ":" & "1"
                        If GlobalData.Rain8UnitDictionary.ContainsKey(sValue) = False Then
                            AddEtherRainUnit(iEther, iEther + 1)
                        End If
                    End If
                Else 'by name
                    sKey = Rain8Key("EtherIP", iEther)
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & GlobalData.gEtherIP(iEther) & Chr(34), "dalraTo.ini")

                    sKey = Rain8Key("EtherPort", iEther)
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & GlobalData.gEtherPort(iEther) & Chr(34), "dalraTo.ini")

                    sKey = Rain8Key("EtherName", iEther)
                    sName = hsForm(oRequest, sKey)
                    If sName <> "" Then
                        sValue = RTData.rtsModuleType(6) & ":" & CStr(iEther + 1) & ":" & "1"
                        If GlobalData.Rain8UnitDictionary.ContainsKey(sValue) = False Then
                            AddEtherRainUnit(iEther, iEther + 1)
                        End If
                        GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & sName & Chr(34), "dalraTo.ini")
                    Else
                        ' An empty name is saved as a pair of quotes, matching the quoted format
                        ' of the other entries.
                        GlobalData.hs.SaveIniSetting("RAIN8SETUP", sKey, Chr(34) & Chr(34), "dalraTo.ini")
                    End If
                End If
            Next
            If RTData.rtbDebugLog = True Then Common.hsWritelog("dalraTo Debug", "EtherPassword length " & CStr(Len(hsForm(oRequest, "EtherPassword"))))
            sPassword = hsForm(oRequest, "EtherPassword")
            ' Input longer than 30 characters is replaced by "pw" and then encrypted like any
            ' other value.
            If sPassword.Length > 30 Then sPassword = "pw" 'prevents a hack
            ' An empty password is stored empty rather than encrypted; the shown placeholder keeps the stored one.
            If sPassword = "" Then
                GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherPassword", "", "dalraTo.ini")
            ElseIf sPassword <> KEPT_PASSWORD Then
                GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherPassword", CryptVBS(sPassword, "Ether"), "dalraTo.ini")
            End If
            ' These four options are saved unquoted, as posted, after all per-master entries.
            GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherPollOption", hsForm(oRequest, "EtherPollOption"), "dalraTo.ini")
            GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherRainModules", hsForm(oRequest, "EtherRainModules"), "dalraTo.ini")
            GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherDelay", hsForm(oRequest, "EtherDelay"), "dalraTo.ini")
            GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherRainByIP", hsForm(oRequest, "EtherRainByIP"), "dalraTo.ini")

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AcceptEtherMasterCount", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Under HS3, rebuilds the HS3DEVICES section from the posted device rows and stores the
    ''' comma-joined device names in HomeseerDevices. Otherwise it saves the posted text directly.
    ''' In both cases it then reinitialises through InitHomeseerApp.
    ''' </summary>
    Public Sub AcceptHomeseerDevicesSelection(ByVal oRequest As Object)
        If GlobalData.HS3 = True Then
            Dim iCount As Int32 = 0
            Dim sParseResult As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim sHSInis As String = GlobalData.hs.GetINISection("HS3DEVICES", "dalraTo.ini")
            If sHSInis <> "" And sHSInis <> "=" Then
                Dim sArr() As String = Split(sHSInis, vbNullChar)
                GlobalData.hs.ClearINISection("HS3DEVICES", "dalraTo.ini")
                ' With N entries already stored, rows 1 to N+1 are read, so a device entered in
                ' the next row is picked up. Rows that are left empty are skipped.
                For iCount = 1 To sArr.Length + 1
                    Dim sTheKey As String = "HSDevice" & CStr(iCount)
                    Dim sTempValue As String = hsForm(oRequest, sTheKey)
                    If sTempValue <> "" Then
                        ' A comma is added only once the list has a name, so the result has no
                        ' leading comma.
                        If sParseResult.ToString <> "" Then sParseResult.Append(",")
                        sParseResult.Append(sTempValue)
                        ' Names that are not HomeSeer devices still go into the HomeseerDevices
                        ' list, but get no off,on entry in HS3DEVICES.
                        If GlobalData.hs.DeviceExists(sTempValue) > -1 Then
                            GlobalData.hs.SaveIniSetting("HS3DEVICES", sTempValue, hsForm(oRequest, "HSDeviceOff" & CStr(iCount)) & "," & hsForm(oRequest, "HSDeviceOn" & CStr(iCount)), "dalraTo.ini")
                        Else
                            Common.hsWritelog("dalraTo", sTempValue & " does not exist as a HS device")
                        End If
                    End If
                Next
            Else
                ' With no stored entries, only row 1 is read and saved, and it is not checked
                ' against DeviceExists.
                GlobalData.hs.SaveIniSetting("HS3DEVICES", hsForm(oRequest, "HSDevice1"), hsForm(oRequest, "HSDeviceOff1") & "," & hsForm(oRequest, "HSDeviceOn1"), "dalraTo.ini")
                sParseResult.Append(hsForm(oRequest, "HSDevice1"))
            End If
            GlobalData.hs.SaveIniSetting("RAIN8SETUP", "HomeseerDevices", sParseResult.ToString, "dalraTo.ini")
            sParseResult = Nothing
        Else
            GlobalData.hs.SaveIniSetting("RAIN8SETUP", "HomeseerDevices", hsForm(oRequest, "HomeseerDevices"), "dalraTo.ini")
        End If
        ' Runs after both the HS3 and the non-HS3 paths, once the settings are written.
        RTData.oCommAndTimer.InitHomeseerApp()
    End Sub

    ''' <summary>
    ''' Saves the posted Rain8X102ConfigUsed value as it is.
    ''' </summary>
    Public Sub AcceptRain8X102Ack(ByVal oRequest As Object)
        GlobalData.hs.SaveIniSetting("RAIN8SETUP", "Rain8X102ConfigUsed", hsForm(oRequest, "Rain8X102ConfigUsed"), "dalraTo.ini")
    End Sub

End Module
