' Shared helper routines used across the module: they build a diagnostic text from the message
' log, choose and reserve device house codes, create the next free virtual device, and convert
' between numbers, hex text, on/off words, booleans and dates. Most calls go through the global hs
' object, with a branch on HS3 choosing between the oHS accessor calls and direct member access on
' the device object. Several routines depend on module state set elsewhere, such as
' rtsMessageFileName, rtbParentIsStandAlone, gParent, gInterfaceAddress and rtbDebugLog. Most
' routines catch exceptions, log them through hsWritelogEx and return an empty or neutral value.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Sockets
Imports System.IO


Partial Module Common

    ''' <summary>
    ''' Builds one text block for diagnostics: an optional header line, then every line of the
    ''' message log with its leading field removed. Returns "" if anything throws.
    ''' </summary>
    Public Function LogFileContents() As String
        Try
            Dim sLine As String
            Using l As New FastString
                ' The header is "computer:serial:major.minor.revision" and is added only when the
                ' licence ini exists under the Config folder.
                If File.Exists(gHomeseerPath & Slash & "Config" & Slash & "dalraTo_License.ini") Then
                    l.Add(rtsThisComputer & ":" & hs.GetIniSetting("Control Systems", "SERIALNUM", "", "dalraTo_License.ini") & ":" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision)
                End If
                If rtsMessageFileName <> "" Then

                    ' FileShare.ReadWrite lets the file be read while another writer still holds
                    ' it open.
                    Using fs As New FileStream(rtsMessageFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Using MyReader As New StreamReader(fs)

                            Dim iLine As Integer
60:
                            With MyReader
70:
                                Do Until .EndOfStream
80:
                                    ' The line break is added before each log line rather than
                                    ' after it, so the header and the first log line are also
                                    ' separated.
                                    l.Add(vbCrLf)

90:
                                    sLine = .ReadLine()
100:
                                    ' InStr is 1-based, so Substring(iLine) drops everything up to
                                    ' and including the first space; "12:00 Started" becomes
                                    ' "Started". A line with no space is kept whole.
                                    iLine = InStr(sLine, " ")
110:
                                    If iLine > 0 Then
120:
                                        sLine = sLine.Substring(iLine)
130:
                                    End If
140:
                                    l.Add(sLine)
150:
                                Loop
160:
                                sLine = l.Value
                                l.Dispose()
170:
                            End With
                            MyReader.Close()
                            MyReader.Dispose()
                        End Using
                        fs.Close()
                        fs.Dispose()
                    End Using
                Else
                    ' With no message file name set, the result is only the header, or "" when the
                    ' licence ini is absent.
                    sLine = l.Value
                    l.Dispose()
                End If
            End Using
            LogFileContents = sLine
        Catch ex As Exception
            LogFileContents = ""
        End Try
    End Function

    ''' <summary>
    ''' Sets rtsRain8HouseCode: "R" when stand-alone, the Rain8HC ini value (default "R") under HS3,
    ''' and otherwise the next free I/O code from the callback, reserved by a "&lt;code&gt;99"
    ''' device.
    ''' </summary>
    Public Sub CreateRain8HouseCode()
        Try
20:
            If rtbParentIsStandAlone = True Then
30:
                rtsRain8HouseCode = "R"

            ElseIf HS3 Then
                rtsRain8HouseCode = hs.GetIniSetting("Homeseer Devices", "Rain8HC", "R", "dalraTo.ini")
40:
            Else
                Dim sRain8HouseCodes As String = ""


                Dim sHouseCode As String = ""
                Dim iRet As Integer
                Dim bNextCode As Boolean = True
                ' Codes in the rejected set (double quote, apostrophe, &, backtick, -, +) are
                ' remembered and the loop asks for another code. Each returned code, rejected or
                ' not, gets a reserved "99" device on the way.
                Do While bNextCode
100:
                    sHouseCode = Chr(callback.GetNextFreeIOCode)
                    If sHouseCode = Chr(34) Or sHouseCode = Chr(39) Or sHouseCode = "&" Or sHouseCode = "`" Or sHouseCode = "-" Or sHouseCode = "+" Then
                        sRain8HouseCodes &= sHouseCode
                        bNextCode = True
                    Else
                        bNextCode = False
                    End If
110:
                    CheckHSDevice(sHouseCode & "99", "dalraTo Rain8 Reserved House Code", "Rain8")
120:
                    If rtbDebugLog Then
130:
                        hsWritelog("dalraTo Debug", "New Returned Rain8 House Code=" & sHouseCode)
140:
                    End If
                Loop

                ' The "99" devices made for rejected codes are deleted again, so only the accepted
                ' code stays reserved. For example, if "&" then "S" are returned, "&99" is removed
                ' and "S99" is kept.
                If sRain8HouseCodes <> "" Then
                    For iLOOP As Integer = 1 To sRain8HouseCodes.Length
                        iRet = hs.DeviceExists(sRain8HouseCodes.Substring(iLOOP - 1, 1) & "99")
                        If iRet >= 0 Then
                            hs.DeleteDevice(iRet)
                        End If
                    Next
                End If
50:
                rtsRain8HouseCode = sHouseCode
60:
                ' A null character from the callback means no house code is left, so the stored
                ' code is cleared and this is logged.
                If rtsRain8HouseCode = vbNullChar Then
70:
                    rtsRain8HouseCode = ""
80:
                    hsWritelog("dalraTo", "Rain8: All house codes have been used")
90:
                End If
101:
            End If
        Catch ex As Exception
121:

            hsWritelogEx("dalraTo", "CreateRain8HouseCode", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the name of the device with code sDC, or "" when DeviceExists reports no such
    ''' device.
    ''' </summary>
    Public Function ZoneName(ByVal sDC As String) As String
        Dim comparenum As Integer = hs.DeviceExists(sDC)
        If comparenum > -1 Then
            Dim e As Object = hs.GetDevice(comparenum)
            If HS3 Then

                Return oHS.Device_name(e)
            Else
                Return e.name
            End If

        End If
        Return ""
    End Function

    ''' <summary>
    ''' Under the service the parent path is used. Otherwise the application folder is used with
    ''' "\Bin\dalraTo" removed, ignoring case. A path containing "\vb\" is replaced by a
    ''' fixed install folder chosen by computer name.
    ''' </summary>
    Public Function StartupPath() As String
        If rtbService Then
            StartupPath = gParentPath
        Else
            Dim sThisComputerName As String
            StartupPath = My.Application.Info.DirectoryPath

            StartupPath = Replace(StartupPath, Slash & "Bin" & Slash & "dalraTo", "", , , CompareMethod.Text)
            If InStr(1, StartupPath, "\vb\", vbTextCompare) > 0 Then
                sThisComputerName = GetThisComputerName()
                If sThisComputerName.ToUpper = "BRANELOR6" Then
                    StartupPath = "d:\Program Files\dalraTo"
                ElseIf sThisComputerName.ToUpper = "BRANELOR5" Then
                    StartupPath = "c:\Program Files (x86)\dalraTo"
                Else
                    StartupPath = "c:\Program Files\dalraTo"
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Formats each byte as two hex digits, joined by ", "; {10, 255} gives "0A, FF". A Nothing
    ''' array gives "".
    ''' </summary>
    Public Function ToHexBytes(ByVal bData() As Byte) As String
        If bData Is Nothing Then Return ""

        Using l As New FastString
            With l
                For ix As Integer = 0 To bData.Length - 1
                    If ix <> 0 Then .Add(", ")
                    .Add(ToHex(CShort(bData(ix))))
                Next
                ToHexBytes = .Value
                .Dispose()
            End With
        End Using

    End Function

    Public Function ToHexByte(ByVal bData As Byte) As String
        ToHexByte = Common.ToHex(CShort(bData))
    End Function

    ''' <summary>
    ''' Writes the label and the character codes of sData as space-separated hex, so "AB" is echoed
    ''' as "Label | 41 42".
    ''' </summary>
    Public Sub EchoHex(ByVal sLabel As String, ByVal sData As String)
        Try
20:
            Dim sTemp As String = ""
30:
            For x As Integer = 1 To sData.Length
40:
                sTemp = sTemp & " " & ToHex(Asc(sData.Substring(x - 1, 1)))
50:
            Next
            ' Substring(1) removes the space that the loop puts before the first value.
            EchoText(sLabel & " | " & sTemp.Substring(1))
        Catch ex As Exception
80:
            hsWritelogEx("dalraTo", "EchoHex", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns a two-digit upper-case hex string for 0 to 255. Values outside that range are logged
    ''' and formatted as "00".
    ''' </summary>
    Public Function ToHex(ByVal iDec As Short) As String
        Dim sOrig As Integer
        Try
20:
            If iDec > 255 Or iDec < 0 Then
30:
                hsWritelog("dalraTo", "Attempting to send " & iDec & " to Rain8, which is too large")
40:
                sOrig = 0
50:
            Else
60:
                sOrig = iDec
70:
            End If
80:
            Dim Hex() As String = Split("0,1,2,3,4,5,6,7,8,9,A,B,C,D,E,F", ",")
90:
            ' The high digit is the value divided by 16 and truncated, the low digit is the
            ' remainder; 171 gives 10 and 11, so "AB".
            Return "" & Hex(Math.Truncate(sOrig / 16)) & _
             Hex(sOrig Mod 16)
        Catch ex As Exception
110:
            hsWritelogEx("dalraTo", "ToHex " & iDec & "," & sOrig, ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Like ToHexBytes but over the characters of a string, using the character codes from Asc;
    ''' "A1" gives "41, 31".
    ''' </summary>
    Public Function ToHexString(ByVal sData As String) As String
        Using l As New FastString
            With l
                For x As Integer = 1 To sData.Length
                    If x <> 1 Then .Add(", ")
                    .Add(ToHex(Asc(sData.Substring(x - 1, 1))))
                Next
                ToHexString = .Value
                .Dispose()
            End With
        End Using
    End Function

    ''' <summary>
    ''' Creates a device at the first unused code from StartCode to MaxCode under the upper-cased
    ''' house code, for example "R5" if "R1" to "R4" exist. Returns that code, or "" when sHouseCode
    ''' is empty, every code is taken, or an error occurs.
    ''' </summary>
    Public Function UseNextVirtualDevice(ByVal sHouseCode As String, ByVal Location As String, ByVal DeviceName As String, ByVal StartCode As Short, ByVal MaxCode As Short, ByVal sIOMisc As String) As String
        Dim DevCode As String
        Dim e As Object
        Dim bCreate As Boolean
        Try
20:
            bCreate = False
30:
            DevCode = ""
            If sHouseCode = "" Then
                Return ""
            End If
40:
            For DevCodeNumber As Short = StartCode To MaxCode
50:
                DevCode = sHouseCode.ToUpper & DevCodeNumber
60:
                ' A negative result from DeviceExists marks the code as free; only the first free
                ' code is used, because of the Exit For below.
                If hs.DeviceExists(DevCode) < 0 Then
70:
                    e = hs.GetDevice(hs.NewDevice(DeviceName, DevCode))
                    If HS3 Then
                        oHS.Device_Location(e) = Location
                        oHS.Device_TypeString(e) = "Rain8"
                        oHS.Device_Code(e) = DevCode
                        oHS.Device_Interface(e) = gParent
                        oHS.Device_Misc_Clear(e) = &H10
                        oHS.Device_IOMisc(e) = sIOMisc
                        oHS.Device_OnOff_Buttons(e)
                    Else
80:
                        With e
90:
                            .Location = Location
100:
                            .Dev_type_string = "Rain8"
110:
                            .HC = DevCode.Substring(0, 1)
120:
                            .DC = DevCode.Substring(1)
130:
                            ' In this branch the interface is set only for house letters outside A
                            ' to Z.
                            If .HC < "A" Or .HC > "Z" Then
140:
                                .Interface = gParent
150:
                            End If
160:
                            .Misc = 0
170:
                            .IoType = CShort(0)
180:
                            .IOMIsc = sIOMisc
190:
                            e = Nothing
200:
                        End With
                    End If
210:
                    ' Every new device starts with an empty string, OFF status, value 0 and the
                    ' current time as last change, and is then saved.
                    With hs
220:
                        .SetDeviceString(DevCode, "")
230:
                        .SetDeviceStatus(DevCode, DeviceStatus.OFF_)
240:
                        .SetDeviceValue(DevCode, 0)
250:
                        .SetDeviceLastChange(DevCode, Now)
260:
                    End With
270:
                    SaveDeviceToDB(DevCode)
280:
                    bCreate = True
290:
                    Exit For
                End If
310:
            Next

            If DevCode.Length > 3 Then
                DevCode = DevCode
            End If
320:
            ' bCreate, not DevCode, decides the result, because DevCode still holds the last code
            ' tried when no free slot was found.
            If bCreate = False Then
330:
                Return ""
            Else
350:
                Return DevCode
            End If

        Catch ex As Exception
380:
            hsWritelogEx("dalraTo", "UseNextVirtualDevice", ex.Message)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Reads a key from the Interview section of the interview ini; a missing key gives "" and so
    ''' False.
    ''' </summary>
    Public Function InterviewBoolean(ByVal sKey As String) As Boolean
        Return (ToBoolean(hs.GetIniSetting("Interview", sKey, "", "dalraTo_Interview.ini")))
    End Function

    ''' <summary>
    ''' Only "", "false" in any case, and "0" count as False; any other text, such as "no" or "off",
    ''' is True.
    ''' </summary>
    Public Function ToBoolean(ByVal s As String) As Boolean
        If s = "" Then
            Return False
        ElseIf s.ToLower = "false" Then
            Return False
        ElseIf s = "0" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds the WIRING values MaxWires0 to MaxWires31, where a missing key counts as 0.
    ''' </summary>
    Public Function MaxWiresTotal() As Short
        Dim sGates As Short = 0
        Dim x As Short = 0
        For x = 0 To 31
            sGates = sGates + GetIniNumber("MaxWires" & x, 0, "WIRING")
        Next
        Return sGates
    End Function

    ''' <summary>
    ''' Maps a space to "_", returns other characters outside 0-9, A-Z and a-z as their decimal
    ''' character code (so "." becomes "46"), and returns letters and digits unchanged. The checks
    ''' compare strings, so a longer s is judged by its ordering as a whole.
    ''' </summary>
    Public Function EncodeCharacter(ByVal s As String) As String
        If s = " " Then
            Return "_"
        ElseIf s < "0" Then
            Return Asc(s)
        ElseIf s > "9" And s < "A" Then
            Return Asc(s)
        ElseIf s > "Z" And s < "a" Then
            Return Asc(s)
        ElseIf s > "z" Then
            Return Asc(s)
        End If
        Return s
    End Function




    ''' <summary>
    ''' Returns gInterfaceAddress if the host has that address. Otherwise it returns the first
    ''' address whose text has a dot and no colon, or "" if there is none.
    ''' </summary>
    Public Function GetIP() As String
        Dim sSaveIPInstance() As String
        Dim x As Integer
        Dim ix As Short
        GetIP = ""
        Try
            Dim str_HostName As String = System.Net.Dns.GetHostName()
            Dim ipHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(str_HostName)
            Dim ipAddress() As System.Net.IPAddress = ipHostEntry.AddressList
            ' Slot 0 starts as "", so the fallback below returns "" when no suitable address was
            ' collected.
            ReDim sSaveIPInstance(0)
            sSaveIPInstance(0) = ""
            ix = -1
            For x = 0 To ipAddress.GetUpperBound(0)
                Dim s As String = ipAddress(x).ToString()
                If s = gInterfaceAddress Then
260:
                    GetIP = gInterfaceAddress
270:
                    Exit For
                Else
                    If InStr(1, s, ".") > 0 Then
                        If InStr(1, s, ":") = 0 Then
                            ix = ix + 1
                            ReDim Preserve sSaveIPInstance(ix)
                            sSaveIPInstance(ix) = s
                        End If
                    End If
                End If
280:
            Next
            If GetIP = "" Then GetIP = sSaveIPInstance(0)
            Return GetIP
        Catch ex As Exception
370:
            hsWritelogNoBlinkEx("dalraTo", "GetIP", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns every address of this host as text, IPv6 included. After an error it returns a
    ''' one-element array holding "".
    ''' </summary>
    Public Function GetIPList() As String()
        Dim sip() As String
        Dim x As Integer
        Try
            Dim str_HostName As String = System.Net.Dns.GetHostName()
            Dim ipHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(str_HostName)
            Dim ipAddress() As System.Net.IPAddress = ipHostEntry.AddressList
            ReDim sip(ipAddress.GetUpperBound(0))
            For x = 0 To ipAddress.GetUpperBound(0)
                sip(x) = ipAddress(x).ToString()
            Next
            Return sip
        Catch ex As Exception
370:
            hsWritelogNoBlinkEx("dalraTo", "GetIPList", ex.Message)
            ReDim sip(0)
            sip(0) = ""
            Return sip
        End Try
    End Function

    ''' <summary>
    ''' Only status 2 maps to "ON" and 3 to "OFF"; any other value gives "FAIL".
    ''' </summary>
    Public Function StatusToOnOff(ByVal iState As Short) As String
        If iState = 2 Then
            Return "ON"
        ElseIf iState = 3 Then
            Return "OFF"
        End If
        Return "FAIL"
    End Function

    Public Function BooleanToOffOn(ByVal b As Boolean) As String
        If b Then
            Return "ON"
        Else
            Return "OFF"
        End If
    End Function

    ''' <summary>
    ''' Compares without regard to case; "", and anything other than on or off, map to DISABLED.
    ''' </summary>
    Public Function OnOffToStatus(ByVal sState As String) As Short
        If sState = "" Then
            Return DeviceStatus.DISABLED
        ElseIf sState.ToLower = "on" Then
            Return DeviceStatus.ON_
        ElseIf sState.ToLower = "off" Then
            Return DeviceStatus.OFF_
        Else
            Return DeviceStatus.DISABLED
        End If
    End Function

    ''' <summary>
    ''' Blocks the calling thread for i milliseconds.
    ''' </summary>
    Public Sub WaitMS(ByVal i As Integer)
        Thread.Sleep(i)
    End Sub

    ''' <summary>
    ''' Both dates are cut to midnight before counting, so 23:59 on one day and 00:01 on the next
    ''' count as 1 day. The result is negative when the first date is later.
    ''' </summary>
    Public Function DaysBetween(ByVal dDateEarlier As Date, ByVal dDateLater As Date) As Integer
        Dim dEarlierMidnight As DateTime = New Date(dDateEarlier.Year, dDateEarlier.Month, dDateEarlier.Day)
        Dim dLaterMidnight As DateTime = New Date(dDateLater.Year, dDateLater.Month, dDateLater.Day)
        Return DateDiff(DateInterval.Day, dEarlierMidnight, dLaterMidnight)
    End Function

    ''' <summary>
    ''' Produces a sortable, 24-hour timestamp without seconds.
    ''' </summary>
    Public Function StdDate(ByVal theDate As Date) As String
        Return theDate.ToString("yyyy-MM-dd HH:mm")
    End Function

    Public Function DecodeHTML(ByVal sText As String) As String
        ' &amp; is replaced last, so "&amp;lt;" becomes the literal "&lt;" rather than "<".
        Return Replace(Replace(Replace(Replace(Replace(Replace(sText, "&#92;", "\"), "&gt;", ">"), "&lt;", "<"), "&#39;", "'"), "&quot;", """"), "&amp;", "&")
    End Function

End Module
