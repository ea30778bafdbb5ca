' Resolves the one-letter house code that prefixes this plug-in's status device codes, and
' creates, names and initializes those devices for a stand-alone, HS3, HS2 or other host.
' GetHouseCode searches the host's devices for a code the plug-in already owns. InitDevices stores
' the result, or a freshly reserved code, in rtsHouseCode and rtsHouseCode2. InitHW resets the
' runtime state and checks the licence before calling InitHW2 and NameTankDevice. NameTankDevice
' builds its device codes from rtsHouseCode, so it relies on InitDevices having set that value
' first.
Imports System
Partial Module Common

    ''' <summary>
    ''' Returns "R" or "S" on a stand-alone host. On HS3 it reads the Rain8HC or StatusHC ini keys
    ''' with the same defaults. Otherwise it returns the house code of the first device that
    ''' matches, or "" if none matches or an exception is caught. A device matches when its
    ''' interface starts with "dalraTo" in any case, its IOMisc equals sIOMisc ignoring case, and
    ''' its house code is a letter; for example, IOMisc "Rain8" matches an argument of "RAIN8".
    ''' </summary>
    Private Function GetHouseCode(Optional ByVal sIOMisc As String = "") As String
        Dim oNextDevice As Object
        Dim oEnum As Object
        Dim bOnStart As Boolean
        Dim bEnumEmpty As Boolean
        Dim sHouseCode As String
        Dim iDevice As Integer
        Dim sMisc As String

        sHouseCode = ""

        Try

            ' An explicit Nothing is treated like the default "", so it matches devices whose
            ' IOMisc is empty.
            If IsNothing(sIOMisc) Then
                sMisc = ""
            Else
                sMisc = sIOMisc.ToLower
            End If

            If rtbParentIsStandAlone Then
                If sMisc = "rain8" Then
                    Return "R"
                Else
                    Return "S"
                End If

            ElseIf HS3 Then
                If sMisc = "rain8" Then
                    Return hs.GetIniSetting("Homeseer Devices", "Rain8HC", "R", "dalraTo.ini")
                Else
                    Return hs.GetIniSetting("Homeseer Devices", "StatusHC", "S", "dalraTo.ini")
                End If

            ElseIf HS2 Then
                oEnum = hs.GetDeviceEnumerator

                ' The outer loop runs again only while a pass saw CountChanged. A match clears
                ' that flag, and Exit Do leaves only the inner loop, so the outer condition is
                ' then False.
                If IsReference(oEnum) Then
                    bEnumEmpty = True
                    Do While bEnumEmpty
                        bEnumEmpty = False

                        Do While Not oEnum.Finished

                            If oEnum.CountChanged Then
                                bEnumEmpty = True
                            End If

                            oNextDevice = oEnum.GetNext

                            If oNextDevice IsNot Nothing Then

                                If oNextDevice.interface <> "" AndAlso oNextDevice.hc <> "" Then
                                    ' The length test keeps Substring from throwing on interface
                                    ' names shorter than "dalraTo".
                                    If oNextDevice.interface.length >= "dalraTo".Length Then
                                        If oNextDevice.Interface.Substring(0, "dalraTo".Length).ToLower = "dalraTo".ToLower Then
                                            If LCase(oNextDevice.IOMIsc) = sMisc Then

                                                ' The uppercased code must sort between "A" and "Z":
                                                ' "s" is accepted as "S", while "5" sorts before "A"
                                                ' and is skipped.
                                                If Not ((oNextDevice.HC).toupper < "A" Or (oNextDevice.HC).toupper > "Z") Then
                                                    sHouseCode = oNextDevice.HC
                                                    bOnStart = True
                                                    bEnumEmpty = False
                                                    Exit Do

                                                End If
                                            End If

                                        End If

                                    End If

                                End If

                            End If
                        Loop
                    Loop
                End If
                oEnum = Nothing

            Else
                ' Other hosts are scanned by index from 1 to DeviceCount with the same filter, and
                ' the first match is returned at once.
                For iDevice = 1 To hs.DeviceCount

                    oNextDevice = hs.GetDevice(iDevice)

                    If oNextDevice.interface <> "" AndAlso oNextDevice.hc <> "" Then

                        If oNextDevice.Interface.length >= "dalraTo".Length AndAlso oNextDevice.Interface.Substring(0, "dalraTo".Length).tolower = "dalraTo".ToLower AndAlso LCase(oNextDevice.IOMIsc) = sMisc Then

                            If Not ((oNextDevice.HC).toUpper < "A" Or (oNextDevice.HC).ToUpper > "Z") Then
                                Return oNextDevice.HC

                            End If

                        End If

                    End If

                Next

            End If

            ' Only the HS2 path reaches this line: it carries the matched code, or "" when nothing
            ' matched.
            Return sHouseCode

        Catch ex As Exception
            hsWritelogEx("dalraTo", " GetHouseCode: ", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the existing device when DeviceExists gives anything other than -1. Otherwise it
    ''' creates and configures a "Sprinkler Status" device and starts it with an empty string, OFF
    ''' status, value 0 and the current time. Any exception is logged and Nothing is returned.
    ''' </summary>
    Public Function NewStatusDevice(ByVal DeviceCode As String, ByVal DeviceName As String) As Object

        Dim hNewDevice As Object
        Dim sNewDevice As Object
        Dim iDeviceRef As Integer

        Try

            iDeviceRef = hs.DeviceExists(DeviceCode)

            If iDeviceRef = -1 Then
                hNewDevice = hs.GetDevice(hs.NewDevice(DeviceName, DeviceCode))
                ' HS3 takes the full code through oHS accessors. Other hosts split it instead, so
                ' "S62" becomes HC "S" and DC "62"; an empty code makes Substring throw, and the
                ' catch then returns Nothing.
                If HS3 Then
                    oHS.Device_Location(hNewDevice) = "Sprinklers"
                    oHS.Device_TypeString(hNewDevice) = "Sprinkler Status"
                    oHS.Device_Code(hNewDevice) = DeviceCode
                    oHS.Device_Interface(hNewDevice) = gParent
                    oHS.Device_Misc_Set(hNewDevice) = 16
                Else
                    sNewDevice = hNewDevice
                    sNewDevice.Location = "Sprinklers"
                    sNewDevice.Dev_type_string = "Sprinkler Status"
                    sNewDevice.HC = DeviceCode.Substring(0, 1)
                    sNewDevice.DC = DeviceCode.Substring(1)
                    sNewDevice.Interface = gParent
                    sNewDevice.Misc = 16
                    sNewDevice.IoType = 3S
                    sNewDevice = Nothing

                End If

                ' These initial values are written for both host branches, addressed by the full
                ' device code.
                With hs

                    .SetDeviceString(DeviceCode, "")
                    .SetDeviceStatus(DeviceCode, DeviceStatus.OFF_)
                    .SetDeviceValue(DeviceCode, 0)
                    .SetDeviceLastChange(DeviceCode, Now)
                End With

                Return hNewDevice

            Else
                Return hs.GetDevice(iDeviceRef)
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "NewStatusDevice: ", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets rtsHouseCode and rtsHouseCode2. If an exception is caught, both keep their previous
    ''' values.
    ''' </summary>
    Public Sub InitDevices()

        Dim sStartHouseCode As String = ""
        Dim sStartHouseCode2 As String = ""
        Dim bFunctionFailed As Boolean
        Dim iDeviceRef As Integer
        Dim c As Short

        Try

            If rtbParentIsStandAlone Then
                sStartHouseCode = "S"
                sStartHouseCode2 = "T"

            ElseIf HS3 Then

                sStartHouseCode = UCase(hs.GetIniSetting("Homeseer Devices", "StatusHC", "S", "dalraTo.ini"))

                ' Asc("") throws, so an empty ini value must be replaced before the next code is
                ' derived.
                If sStartHouseCode = "" Then sStartHouseCode = "S"
                ' The second code is the next character code, e.g. "S" gives "T".
                sStartHouseCode2 = Chr(Asc(sStartHouseCode) + 1)
            Else

                ' On this path sStartHouseCode2 stays "", and GetHouseCode() with no argument
                ' matches only devices whose IOMisc is empty.
                Dim sFreeCodeConfirmed As String = ""
                sStartHouseCode = GetHouseCode()

                If rtbDebugLog Then
                    hsWritelog("dalraTo Debug", "Returned House Code=" & sStartHouseCode)
                End If

                ' The loop asks the host for free codes until one is not among the six rejected
                ' punctuation characters. Each returned code, accepted or not, gets a placeholder
                ' device at code & "99".
                If sStartHouseCode = "" Then
                    bFunctionFailed = True
                    Do While bFunctionFailed
                        sStartHouseCode = Chr(callback.GetNextFreeIOCode)
                        If sStartHouseCode = """" Or sStartHouseCode = "'" Or sStartHouseCode = "&" Or sStartHouseCode = "`" Or sStartHouseCode = "+" Or sStartHouseCode = "-" Then
                            ' Rejected codes are collected so that their placeholder devices can
                            ' be removed after the loop.
                            sFreeCodeConfirmed = sFreeCodeConfirmed & sStartHouseCode
                            bFunctionFailed = True
                        Else
                            bFunctionFailed = False
                        End If

                        ASPInit.CheckHSDevice(sStartHouseCode & "99", "dalraTo Reserved House Code", "")

                        If rtbDebugLog Then
                            hsWritelog("dalraTo Debug", "New Returned House Code=" & sStartHouseCode)
                        End If

                    Loop

                    ' Only placeholders for rejected codes are deleted. For example, after "&"
                    ' then "T", "&99" is removed and "T99" stays.
                    If sFreeCodeConfirmed <> "" Then
                        For c = 1 To CShort(sFreeCodeConfirmed.Length)
                            iDeviceRef = hs.DeviceExists(sFreeCodeConfirmed.Substring(c - 1, 1) & "99")
                            If iDeviceRef >= 0 Then
                                hs.DeleteDevice(iDeviceRef)
                            End If
                        Next
                    End If

                End If

                ' The code is saved as its character number, e.g. "T" is stored as 84.
                hs.SaveIniSetting("Control Systems", "HouseCode", Asc(sStartHouseCode), "dalraTo.ini")

            End If

            rtsHouseCode = sStartHouseCode
            rtsHouseCode2 = sStartHouseCode2

        Catch ex As Exception

            hsWritelogEx("dalraTo", "InitDevices:", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns "" at once if X10, IR or IO support is enabled. After a verified licence it returns
    ''' InitHW2's result and marks the hardware initialized. If an exception is caught, it returns
    ''' whatever sDriverVersion already held.
    ''' </summary>
    Public Function InitHW(ByVal Port As Integer) As String

        Dim sDriverVersion As String = ""

        Try

            If gX10Enabled Or gIREnabled Or gIOEnabled Then
                Return ""
            End If

            InterviewDictionary = Nothing

            ' The last email time is set 55 minutes before now rather than to now.
            rtdLastEmailTime = DateAdd(DateInterval.Minute, -55, Now)
            rtdPreviousWaterTankDate = Now
            rtiPreviousSiteWater = 0
            SensorDatabaseGroup = "Sensors"

            Call CheckLicensedVersion()
            If HS2 Or HS3 Then
                If Not rtbHSLicenseVerified Then
                    ' On HS2 or HS3 without a verified licence, the version is set to 2 and "" is
                    ' returned; other hosts fall through to "No License Verified". Initialization
                    ' ends here, so that Timer1 goes on retrying the licence check.
                    gLicensedVersion = 2
                    rtbInitializationActive = False
                    Return ""
                Else
                    sDriverVersion = InitHW2(Port)

                    NameTankDevice()

                    rtbHWInitialized = True
                    Return sDriverVersion
                End If

            Else

                ' Hosts other than HS2 and HS3 without a verified licence skip this block and
                ' receive "No License Verified".
                If rtbHSLicenseVerified Then
                    sDriverVersion = InitHW2(Port)

                    NameTankDevice()

                    rtbHWInitialized = True
                    Return sDriverVersion
                End If
            End If

            Return "No License Verified"

        Catch ex As Exception
            hsWritelogEx("dalraTo", "InitHW:", ex.Message)
            Return sDriverVersion
        End Try
    End Function
    ''' <summary>
    ''' Renames device 62 only when its name differs from the trimmed rtsStatusDevices(62) entry. In
    ''' that case it also resets the device's value to rtiWaterTankLevelMax, renames device 63 and
    ''' clears device 63's string. When the name already matches, neither device is changed.
    ''' </summary>
    Private Sub NameTankDevice()
        Dim oNextDevice As Object
        Dim iDeviceRef As Integer

        Try

            ' The number is appended as text, so house code "S" gives "S62", and an empty
            ' rtsHouseCode gives "62".
            iDeviceRef = hs.DeviceExists(rtsHouseCode & 62)

            If iDeviceRef > -1 Then

                oNextDevice = hs.GetDevice(iDeviceRef)

                If HS3 Then
                    If oHS.device_name(oNextDevice) <> Trim(rtsStatusDevices(62)) Then
                        oHS.device_name(oNextDevice) = Trim(rtsStatusDevices(62))
                        hs.SetDeviceValue(rtsHouseCode & 62, rtiWaterTankLevelMax)

                        iDeviceRef = hs.DeviceExists(rtsHouseCode & 63)
                        If iDeviceRef > -1 Then
                            oNextDevice = hs.GetDevice(iDeviceRef)
                            oHS.device_name(oNextDevice) = Trim(rtsStatusDevices(63))
                            hs.SetDeviceString(rtsHouseCode & 63, "")
                        End If
                    End If

                Else
                    If oNextDevice.name <> Trim(rtsStatusDevices(62)) Then
                        oNextDevice.name = Trim(rtsStatusDevices(62))
                        hs.SetDeviceValue(rtsHouseCode & 62, rtiWaterTankLevelMax)

                        iDeviceRef = hs.DeviceExists(rtsHouseCode & 63)
                        If iDeviceRef > -1 Then
                            oNextDevice = hs.GetDevice(iDeviceRef)
                            oNextDevice.name = Trim(rtsStatusDevices(63))
                            hs.SetDeviceString(rtsHouseCode & 63, "")
                        End If
                    End If

                End If
                oNextDevice = Nothing
            End If


        Catch ex As Exception
            ' Errors from this method are logged under the "InitDevices:" label.
            hsWritelogEx("dalraTo", "InitDevices:", ex.Message)
        End Try

    End Sub

End Module
