Imports System.IO

Module Registration
    Dim sResponse As String
    Public Function CheckRegistration() As String
        'Purpose:   See if we are registered

        Dim oFini As IniTool
        Dim e As Integer
        Dim sChkKey As String
        Dim sRegistered As String
        Dim sLevel As String
        Dim sVolume As String
        Dim sDate As String
        Try
            Const INI As String = "dalraTo_License.ini"
            LicenseIniFile = INI
            gSprinklerPath = StartupPath() & Slash
            sComputerName = GetThisComputerName()


            sMAC = GetMAC()

            If sMAC = "" Then
                sMAC = sComputerName
            End If

            ' start with the directory this program is in
            sPath = gSprinklerPath & "Config" & Slash
            sConfigPath = sPath & LicenseIniFile

            If Not File.Exists(sConfigPath) Then
                CheckRegistration = ""
                Exit Function
            End If
            '
            'Get the current volume id
            '
            sVolumeID = VolumeID()
            '
            bRegistered = False
            bTrial = False
            sRegistered = ""
            sLevel = ""
            sLicenseKey = ""
            sDate = ""
            If Not bRegistered Then
                'Open the file that contains the validation data
                'Load thefile into an ini object
                oFini = New IniTool
                oFini.Load(sConfigPath)
                sLicenseKey = oFini.Read("Control Systems", "License", "none")

                If sLicenseKey <> "none" Then
                    sRegistered = DeCryptVBS(sLicenseKey, "License")
                    If sLicenseKey.Length > 2 Then sDate = sRegistered.Substring(2)
                    sLevel = oFini.Read("Control Systems", "SerialNum", "")
                End If

                If sLicenseKey = "none" And GetSetting(My.Application.Info.Title, "License", "Trial", "") = "" Then
                    GoTo Unlicensed
                End If
                'Compare reg codes
                If sRegistered.Length > 9 Then
                    If sVolumeID = "" Then
                        bRegistered = Replace(sRegistered, ":", "") = sMAC Or sRegistered = sComputerName
                        If Not bRegistered Then
                            If Replace(sRegistered, ":", "").Length > 12 Then
                                sVolume = Replace(sRegistered, ":", "")
                                bRegistered = sVolume.Substring(sVolume.Length - 12) = sMAC
                            End If
                        End If
                    Else
                        sVolume = sRegistered.Substring(0, 9)
                        sChkKey = Replace(sRegistered.Substring(9), ":", "")
                        bRegistered = sVolume = sVolumeID Or sChkKey = sMAC Or sChkKey = sComputerName
                        If Not bRegistered Then
                            If Replace(sRegistered, ":", "").Length >= 12 Then
                                sVolume = Replace(sRegistered, ":", "")
                                sChkKey = sVolume.Substring(sVolume.Length - 12)
                                bRegistered = sChkKey = sMAC
                            End If
                        End If
                    End If
                    If Not bRegistered Then
                        sVolume = sRegistered.Substring(0, 9)
                        sChkKey = Replace(sRegistered.Substring(9), ":", "")
                        bRegistered = sVolume = sVolumeID Or sChkKey = sMAC Or sChkKey = sComputerName
                    End If
                End If

                'Check for trial key in Registry
                If Not bRegistered Then
                    'Check Trial time
                    If IsDate(sDate) And GetSetting(My.Application.Info.Title, "License", "Trial", "") = sLicenseKey Then
                        e = 15 + CInt(DateDiff(DateInterval.Day, Now, CDate(sDate)))
                        If e >= 0 Then
                            bRegistered = True
                        End If
                    End If
                End If
                'Remove all local traces
Unlicensed:
                oFini.Close()
                oFini = Nothing
            End If
            If bRegistered Then
                If sVolumeID = "" Then
                    sChkKey = Replace(sRegistered, ":", "")
                    bTrial = sChkKey <> sMAC And sChkKey <> sComputerName
                Else
                    sVolume = sRegistered.Substring(0, 9)
                    sChkKey = Replace(sRegistered.Substring(9), ":", "")
                    bTrial = sVolume <> sVolumeID And sChkKey <> sMAC And sChkKey <> sComputerName
                End If
                If bTrial Then
                    'Trial version
                    sLevel = "TRL"
                    If IsDate(sDate) Then
                        If 15 + DateDiff(DateInterval.Day, Now, CDate(sDate)) < 0 Then sLevel = ""
                    Else
                        sLevel = ""
                    End If
                Else
                    sLevel = GetLicenseLevel(sLevel)
                End If
            Else
                sLevel = "" 'return
            End If
            CheckRegistration = sLevel

        Catch ex As Exception
            CheckRegistration = ""
        End Try
    End Function

    Public Function GetLicenseLevel(ByVal sReg As String) As String
        'Purpose:   Scan the serial number for the level of registration

        Dim sRegistered As String

        'Upgrade from Standard - Beginning of the project
        If sReg.Length = 19 Then
            'Add the LEG key
            sRegistered = sReg & "-" & ChecksumSerial(sReg & "-0LEG") & "LEG"
        Else
            sRegistered = sReg
        End If
        If ChecksumSerial(sRegistered) = sRegistered.Substring(20, 1) Then
            GetLicenseLevel = sRegistered.Substring(sRegistered.Length - 3)
        Else
            GetLicenseLevel = "PRO"
        End If

    End Function


    Public Function GetMAC() As String
        'Purpose: Read The current MAC address from the network interface card

        Dim adapters As System.Net.NetworkInformation.NetworkInterface()

        adapters = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

        For Each adapter As System.Net.NetworkInformation.NetworkInterface In adapters
            ' use the first adapter that is up
            If adapter.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                Return adapter.GetPhysicalAddress().ToString()
            End If
        Next
        Return ""

    End Function


    Public Function VolumeID() As String
        'Purpose:   Get the volume id of the current drive

        Dim c As Integer
        Dim cd As String
        Dim s As String
        Try
            c = InStr(gSprinklerPath, ":")
            If c > 0 Then
                cd = gSprinklerPath.Substring(0, c)
            Else
                cd = "C:"
            End If

            s = HiddenShell("vol " & cd)
            c = InStr(1, s, "Volume Serial Number is ", CompareMethod.Text)
            If c > 0 Then
                s = Trim(s.Substring(c + "Volume Serial Number is ".Length - 1))
                Return s.Substring(0, 9)
            End If

            Return ""

        Catch ex As Exception
            Return ""
        End Try

    End Function
    Private Function HiddenShell(ByVal sCommand As String) As String
        'Purpose:   Run a command in a hidden command window and return its output

        'ProcessStartInfo of Cmd.exe and hide the window.
        Dim Shell As New ProcessStartInfo("cmd.exe")
        Try
            With Shell
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
                .UseShellExecute = False
                .WindowStyle = ProcessWindowStyle.Hidden
                .CreateNoWindow = True
            End With

            'Creating the process
            Dim TestProcess As Process
            TestProcess = Process.Start(Shell)

            Dim W As StreamWriter = TestProcess.StandardInput 'Get the input
            Dim R As StreamReader = TestProcess.StandardOutput 'Get the output

            'Setting the AutoFlush property to true..
            'if false, the W.Flush method must called after each WriteLine
            W.AutoFlush = True

            'Write the specified command to the process
            W.Write(sCommand & Environment.NewLine)

            W.Write("exit" & Environment.NewLine)
            'Cmd.exe exit is important! if not the ReadToEnd method of StreamReader does not exit

            'wait max 10 secs and kill process
            TestProcess.WaitForExit(10 * 1000)

            'Read all Bytes from stdout
            Dim allout As String

            If TestProcess.HasExited = False Then
                TestProcess.Kill()
                allout = ""
            Else
                allout = R.ReadToEnd()
            End If

            'Close all streams and process
            W.Close()
            R.Close()
            TestProcess.Close()

            Return allout

        Catch ex As Exception
            hsWritelogEx("dalraTo", "HiddenShell", ex.Message)
            Return ""
        End Try

    End Function

    Public Sub SetLicenseLevel(ByVal sLevel As String)
        'Purpose:   Set the global version according to the licensing level

        Dim bt As String
        If sLevel = "" Then
            bt = ""
        Else
            bt = sLevel.ToUpper
        End If
        gLicensedVersion = 0  'price based licensing level
        rtbExpertModeDefault = "0" 'don't display advanced elements
        Select Case bt
            Case "STD"  'Base Level
                gLicensedVersion = 1
            Case "PRO"  'Professional Level
                gLicensedVersion = 2
            Case "LEG"  'Legacy Level
                gLicensedVersion = 2
                rtbExpertModeDefault = "1" 'display advanced elements on upgrade if they had Pro with the advanced elements
            Case "TRL"
                gLicensedVersion = 3
        End Select

    End Sub
    Public Function GetLicenseLevel(ByVal bTrial As Boolean) As String
        'Purpose:   Read the license type from the ini file entry

        Dim oFini As IniTool
        Dim sZ As String

        Try
            'Open the file that contains the validation data
            'Load thefile into an ini object
            oFini = New IniTool
            oFini.Load(sConfigPath)

            sZ = oFini.Read("Control Systems", "SerialNum", "")
            oFini.Close()
            oFini = Nothing

            If bTrial Then
                'Trial version
                sZ = "TRL"
            Else
                'Upgrade Standard - beginning of the project
                If sZ.Length = 19 Then
                    sZ = sZ & "-" & ChecksumSerial(sZ & "-0LEG") & "LEG"
                End If

                If ChecksumSerial(sZ) = sZ.Substring(20, 1) Then
                    sZ = sZ.Substring(sZ.Length - 3)
                Else
                    sZ = "PRO"
                End If
            End If
            GetLicenseLevel = sZ

        Catch ex As Exception
            GetLicenseLevel = "BAS"
        End Try
    End Function
    Private Function ChecksumSerial(ByVal sNumber As String) As String
        'Purpose:   Calculate the last digit of the serial number

        Dim i As Short
        Dim j As Integer
        Dim sV As String
        Dim s As String

        If sNumber.Length < 19 Then
            ChecksumSerial = CStr(0)
            Exit Function
        End If

        sV = Replace(sNumber, "-", "")

        j = 0
        For i = 1 To 16
            j = j + CInt(Val(sV.Substring(i - 1, 1)))
        Next
        s = sNumber.Substring(sNumber.Length - 3)

        Select Case s
            Case "STD"
                j = j + 1
            Case "PRO"
                j = j + 2
            Case "TRL"
                j = j + 3
        End Select
        j = j Mod 10

        ChecksumSerial = CStr(j)

    End Function
    Public Sub TrialClick()
        'Purpose:   Start a 15 day trial.

        Dim bCapture As Boolean
        Dim sLicense As String
        Dim sKey As String
        Dim sPeriod As String
        Dim oFini As IniTool
        Dim sMessage As String

        Try
            sPeriod = "1"

            oFini = New IniTool
            'Check to see if we are already in a trial period
            oFini.Load(sConfigPath)
            sKey = oFini.Read("Control Systems", "License", "none")
            sMessage = "Trial40 Key=" & sKey
            TraceMessage(sMessage, False, False)
            If sKey = "none" Then
                bCapture = True
            Else
                sLicense = DeCryptVBS(sKey, "License")
                'Get the current trial period
                sPeriod = sLicense.Substring(0, 1)
                sMessage = "Trial150 Period=" & sPeriod & ", Button=" & sTrialButton
                TraceMessage(sMessage, False, False)
                'Check the trial period to see if it matches the current button
                If sPeriod <> sTrialButton.Substring(0, 1) Then
                    'Recapture the time for new button
                    sPeriod = sTrialButton.Substring(0, 1)
                    bCapture = True
                End If
            End If

            'Capture the new trial period
            sMessage = "Trial190 bCapture=" & bCapture
            TraceMessage(sMessage, False, False)
            If bCapture Then
                sKey = CryptVBS(sPeriod & "~" & Now, "License")
                'Write the key to the ini file and save
                oFini.WriteKey("Control Systems", "License", sKey)
                SaveSetting(My.Application.Info.Title, "License", "Trial", sKey)
                oFini.Save()
                sMessage = "Trial101 Key=" & sKey
                TraceMessage(sMessage, False, False)
            End If

            oFini.Close()
            oFini = Nothing

            'Set the global flag that tells us that we are in a trial period.
            bTrial = True
            bRegistered = True
            If Not rtbHSLicenseVerified Then
                SetLicenseLevel("TRL")
                rtbHSLicenseVerified = True
                InitHW2(0)  'initialize input and output
                rtbHWInitialized = True
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "TrialClick", ex.Message)
        End Try

    End Sub
    Public Function RegistrationClick(ByVal sSerialNumber As String, ByVal sContactInfo As String, ByVal sZip As String) As String
        'Purpose:   Process the registration on line
        ' the exception message is returned as text to the register form buffer

        Dim sForm As String
        Dim sKey As String
        Dim sVolume As String
        Dim sComputer As String
        Dim sContact As String
        Dim sReply As String

        Dim sZipCode As String

        Try
            sVolume = CryptVBS(sVolumeID, "Volume")
            sComputer = CryptVBS(sMAC, "Computer")
            sKey = CryptVBS(sVolumeID & sMAC, "License")
            sZipCode = ("00000" & sZip)
            sZipCode = CryptVBS(sZipCode.Substring(sZipCode.Length - 5), "Zip")
            sContact = CryptVBS(sContactInfo, "Contact")

            'Just submit the serial number entered by the user.
            '  questions can be verified via the email address.
            sResponse = ""

            sForm = "SerialNumber=" & sSerialNumber.ToUpper
            sForm = sForm & "&Key=" & sZipCode & "," & sVolume & "," & sComputer & "," & sContact
            TraceMessage("Register sForm=" & sForm, False, False)
            oTCPClient.GetURL(8, "http://registration.example/Register.asp?" & sForm)

            Do While rtoINET_Timer(8).Enabled
                System.Threading.Thread.Sleep(300)
            Loop

            sResponse = rtsINET_Data(8)

            TraceMessage("Register Response=" & sResponse, False, False)
            If sResponse = "" Then sResponse = "Unable to connect to registration site.  Please try again"

            sReply = Trim(StripHTML(sResponse))
            If sReply <> "" AndAlso sReply.ToLower = "pass" Then
                sResponse = "Registration Successful"
                TraceMessage("Register Accepted", False, False)

                SaveUnlockCode(sKey, sSerialNumber, sContactInfo)
                TraceMessage("Register Saved", False, False)

                bRegistered = True
                If Not rtbHSLicenseVerified Then
                    SetLicenseLevel(GetLicenseLevel(sSerialNumber))
                    rtiVersion = gLicensedVersion
                    gDisplayVersion = MasterASP.DisplayVersion()
                    InitHW2(0)  'initialize input and output
                    rtbHWInitialized = True
                End If
            End If


            RegistrationClick = sResponse

        Catch ex As Exception
            hsWritelogEx("dalraTo", "RegistrationClick", ex.Message)

            RegistrationClick = ex.Message
        End Try

    End Function

    Private Sub SaveUnlockCode(ByVal sCode As String, ByVal sSerial As String, ByVal sContact As String)
        'Purpose: Save the registration code to the ini file.

        Dim oFINI As New IniTool
        With oFINI
            .Load(sConfigPath)
            .WriteKey("Control Systems", "License", sCode)
            .WriteKey("Control Systems", "SerialNum", sSerial)
            .WriteKey("Control Systems", "ContactInfo", sContact)
            .Save()
            .Close()
        End With
        oFINI = Nothing

    End Sub
End Module
