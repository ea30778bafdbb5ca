''' <summary>
''' Tracks one reading as a Current/Previous string pair, along with its source and target device
''' codes, a numeric FunctionType, and an Interval that together select how the reading is filtered.
''' ChangeDC reads the source device through hs, derives a value for the function type, and reports
''' whether the target device differs from it. Change applies similar processing to a string passed
''' in, and stores it only when it differs from Current and passes a range check. CurrentDC reloads
''' the source without filtering. nCumulative, iHour and sLast persist between calls, so hourly and
''' midnight baselines depend on calls arriving over time, and the configuration must be set before
''' the first call.
''' </summary>
<System.Runtime.InteropServices.ProgId("Sensor_NET.Sensor")> Public Class Sensor
    Private sPrevious As String
    Private sCurrent As String
    Private sTargetDC As String
    Private sSourceDC As String
    Private sStation As String
    Private iSource As Short
    Private iIndex As Short
    Private sField As String
    Private iFunctionType As Short
    Private nCumulative As Single
    Private iHour As Short
    Private iInterval As Short
    Private sLast As String
    Private nGallonsPerCount As Single
    Private Sub Class_Initialize_Renamed()
        ' -999 marks a reading that has never been loaded; because it is numeric, CurrentScaled
        ' turns it into -99900 (or -9990000 for type 23) rather than 0.
        sCurrent = "-999"
        sPrevious = ""
        nCumulative = 0 ' have to start it somewhere, 0 seems the best guess :-)
        ' -1 never equals Now.Hour, so the first hourly check in type 23 and type 4 processing
        ' always treats the call as a new hour.
        iHour = -1
        sLast = "0"
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Seeds the baseline used by the cumulative function types; a negative value makes the next
    ''' type 4 call (Interval above 1 in ChangeDC, Interval 3 in Change) rebuild the baseline from
    ''' the reading minus Current.
    ''' </summary>
    Public WriteOnly Property Cumulative() As Single
        Set(ByVal Value As Single)
            nCumulative = Value
        End Set
    End Property
    Public Property GallonsPerCount() As Single
        Get
            GallonsPerCount = nGallonsPerCount
        End Get
        Set(ByVal Value As Single)
            nGallonsPerCount = Value
        End Set
    End Property
    Public Property Current() As String
        Get
            Current = sCurrent
        End Get
        Set(ByVal Value As String)
            ' Save off to Previous
            sPrevious = sCurrent
            ' The shift happens on every assignment, so setting the same value twice leaves
            ' Previous equal to Current.
            sCurrent = Value
        End Set
    End Property
    Public ReadOnly Property Previous() As String
        Get
            Previous = sPrevious
        End Get
    End Property
    Public Property Source() As Short
        Get
            Source = iSource
        End Get
        Set(ByVal Value As Short)
            iSource = Value
        End Set
    End Property
    Public Property Interval() As Short
        Get
            Interval = iInterval
        End Get
        Set(ByVal Value As Short)
            iInterval = Value
        End Set
    End Property
    Public Property FunctionType() As Short
        Get
            FunctionType = iFunctionType
        End Get
        Set(ByVal Value As Short)
            iFunctionType = Value
        End Set
    End Property
    Public Property TargetDC() As String
        Get
            TargetDC = sTargetDC
        End Get
        Set(ByVal Value As String)
            sTargetDC = Value
        End Set
    End Property
    Public Property SourceDC() As String
        Get
            SourceDC = sSourceDC
        End Get
        Set(ByVal Value As String)
            sSourceDC = Value
        End Set
    End Property
    Public Property Station() As String
        Get
            Station = sStation
        End Get
        Set(ByVal Value As String)
            sStation = Value
        End Set
    End Property
    Public Property index() As Short
        Get
            index = iIndex
        End Get
        Set(ByVal Value As Short)
            iIndex = Value
        End Set
    End Property
    Public Property Field() As String
        Get
            Field = sField
        End Get
        Set(ByVal Value As String)
            sField = Value
        End Set
    End Property
    Public ReadOnly Property CurrentScaled() As String
        Get
            ' A numeric Current is scaled by 100, or by 10000 for type 23; for example "0.5" gives
            ' 50, or 5000 for type 23, and the Single result converts implicitly to the String
            ' return. Non-numeric text yields "0".
            If IsNumeric(sCurrent) Then
                If iFunctionType = 23 Then
                    CurrentScaled = ValNum(sCurrent) * 100 * 100
                Else
                    CurrentScaled = ValNum(sCurrent) * 100
                End If
            Else

                CurrentScaled = "0"
            End If

        End Get
    End Property
    ''' <summary>
    ''' Reads the source device and derives a value according to FunctionType. It stores that value
    ''' in sCurrent only when it passes the type's check, and returns True when the target device
    ''' differs from it. Previous is not updated here, unlike in Change and CurrentDC. Any
    ''' exception, including a failed CType of the cleaned string to Single, is logged with the
    ''' intermediate strings and returns False; any state changed before the failure stays changed.
    ''' </summary>
    Public Function ChangeDC() As Boolean
        ' These are initialized up front so that the Catch log can print them even when the
        ' failure happens before they are assigned.
        Dim sTestString As String = ""
        Dim sTesting As String = ""
        Dim sTestNum As String = ""
        ' For every type except 11 and 23, the CStr form of nCurrent becomes sCurrent and is
        ' compared as text with CStr of the target's cleaned reading after commas become periods.
        ' Type 11 instead stores "1" or "0" from hs.isOn and compares the two devices'
        ' DeviceStatus values.
        Dim nCurrent As Single
        Try
            ' Get current LCR value
20:         sTestString = hs.DeviceString(sSourceDC)
30:         sTesting = StripHTML(sTestString)
40:         sTestNum = MakeNumber(sTesting)
50:         nCurrent = CType(sTestNum, Single)

60:         ' Scale up sCurrent
            Dim nTest As Single
70:         Dim bChanged As Boolean = False
            Dim dtCheck As Date
80:         Select Case iFunctionType
                ' Type 23 always counts as changed and writes sCurrent directly; the final
                ' comparison then multiplies sCurrent by 100 and compares it with the target's
                ' number.
                Case 23
100:                bChanged = True
90:                 If iInterval <> 0 Then
110:                    dtCheck = Now
                        ' With an Interval set, every call during hour 0 keeps both the baseline
                        ' and the value at zero, so the first delta after midnight is the full
                        ' reading.
                        If dtCheck.Hour = 0 Then ' have cumulative resets, but only once a day
120:                        nCumulative = 0
130:                        sCurrent = "0"
140:                    Else
                            dtCheck = Now
                            ' During the first five minutes of any hour nothing is updated, so
                            ' sCurrent keeps its last value.
                            If dtCheck.Minute < 5 Then
150:                        Else
                                ' Once per hour, the reading minus the baseline becomes the value
                                ' and the reading becomes the new baseline; for example, baseline
                                ' 120 and reading 125.5 give sCurrent "5.5" and baseline 125.5. A
                                ' negative difference writes "0" and leaves iHour unchanged, so a
                                ' later call in the same hour tries again.
                                If iHour <> Now.Hour Then ' have we hit a new hour yet
160:                                nTest = (nCurrent - nCumulative) 'компенсируем впер
170:                                If nTest >= 0 Then '
180:                                    iHour = Now.Hour
190:                                    nCumulative = nCurrent
200:                                    sCurrent = CStr(nTest)
210:                                Else
220:                                    sCurrent = "0"
230:                                End If
240:                            End If
                            End If
                        End If
                    Else
                        ' Without an Interval, the cleaned numeric string is stored unchanged.
                        sCurrent = sTestNum 'убираем все лишнее
250:                End If
                Case 29
                    ' GallonsPerCount is 0 until it is set, in which case every reading becomes 0.
                    nCurrent = nCurrent * GallonsPerCount 'перевели в галоны
                    ' Types 29, 13, 11 and any unlisted type always pass. Types 0, 6 and 2 pass
                    ' only inside fixed ranges; for example, type 0 rejects exactly 0 and anything
                    ' outside -50 to 200. A rejected reading leaves sCurrent untouched and returns
                    ' False.
                    bChanged = True
260:            Case 13
270:                bChanged = True
280:            Case 0
290:                bChanged = ((nCurrent <> 0) And (nCurrent > -50) And (nCurrent < 200))
300:            Case 6
310:                bChanged = ((nCurrent >= 0) And (nCurrent <= 100))
320:            Case 2
330:                bChanged = ((nCurrent >= 0) And (nCurrent < 150))
340:            Case 4
350:                If iInterval = 0 Then
360:                    If iHour = Now.Hour Then ' have we hit a new hour yet
370:                        sLast = CStr(nCurrent)
380:                        nCurrent = nCumulative + nCurrent
390:                    Else
                            ' A new hour seen during hour 0 closes the day: the value is the
                            ' baseline plus the last stored reading, then the baseline and sLast
                            ' reset and iHour becomes 0, so later calls in hour 0 take the
                            ' same-hour branch.
                            If Now.Hour = 0 Then
400:                            nCurrent = nCumulative + ValNum(Replace(sLast, ",", "."))
410:                            nCumulative = 0
420:                            sLast = "0"
430:                            iHour = 0
440:                        Else
                                ' After minute 5 of a new hour, the previous hour's last reading
                                ' is folded into the baseline; for example, baseline 10, sLast "3"
                                ' and reading 1 give baseline 13 and value 14. Before minute 5 the
                                ' value is just the baseline and iHour stays unchanged, so the
                                ' next call retries.
                                If Now.Minute > 5 Then
450:                                nCumulative = nCumulative + ValNum(Replace(sLast, ",", "."))
460:                                nCurrent = nCumulative + nCurrent
470:                                iHour = Now.Hour
480:                                sLast = "0"
490:                            Else
500:                                nCurrent = nCumulative
510:                            End If
                            End If
                        End If
520:                ElseIf iInterval > 1 Then
                        ' A negative baseline, such as one given through the Cumulative setter, is
                        ' rebuilt as the reading minus the numeric Current and clamped at 0. After
                        ' that, the first call in hour 0 takes the reading as the day's baseline,
                        ' and every call reports the reading minus it; for example, baseline 500
                        ' and reading 512 give 12, which must still fall in 0 to 150.
                        If nCumulative < 0 Then
                            nCumulative = nCurrent - ValNum(sCurrent) ' to initialize with some sane value
                            If nCumulative < 0 Then nCumulative = 0
                        End If
530:                    If ((Now.Hour = 0) And (iHour <> 0)) Then ' have we hit a new hour yet
540:                        nCumulative = nCurrent
550:                    End If
560:                    iHour = Now.Hour
570:                    nCurrent = nCurrent - nCumulative
580:                End If
590:                bChanged = ((nCurrent >= 0) And (nCurrent < 150))
600:            Case 11
610:                bChanged = True
620:            Case Else
630:                bChanged = True
640:        End Select
650:        If bChanged Then
660:            If iFunctionType = 11 Then
680:                If hs.isOn(sSourceDC) Then
690:                    sCurrent = "1"
700:                Else
710:                    sCurrent = "0"
720:                End If
670:                ChangeDC = (hs.DeviceStatus(sSourceDC) <> hs.DeviceStatus(sTargetDC))
                ElseIf iFunctionType <> 23 Then
740:                sCurrent = CStr(nCurrent)
750:                ChangeDC = sCurrent <> CStr(ValNum(Replace(StripHTML(hs.DeviceString(sTargetDC)), ",", ".")))
                Else
780:                If rtbDebugLog Then
790:                    Call hsWritelog("dalraTo Debug", "ET Source=" & SourceDC & ", Hour=" & iHour & _
                            ", sCurrent=" & sCurrent & ", nCumulative=" & nCumulative & _
                            ", nCurrent=" & nCurrent & ", Change=" & bChanged & ",String=" & sTestString)
800:                End If
770:                ChangeDC = ValNum(sCurrent) * 100 <> CType(MakeNumber(Replace(StripHTML(hs.DeviceString(sTargetDC)), ",", ".")), Single)
                End If
            Else
830:            ChangeDC = False
            End If
        Catch e As Exception
860:        Call hsWritelogEx("dalraTo", "ChangeDC, SouceDC=" & sSourceDC & ", TargetDC=" & sTargetDC & "s=" & sTestNum & ", s2=" & sTesting & ", nCurrent=" & nCurrent & ",String=" & sTestString, e.Message)
            ' A failed read is reported as no change.
            ChangeDC = False
        End Try

    End Function
    ''' <summary>
    ''' Processes an incoming reading string much as ChangeDC processes a device read, but only
    ''' updates this object. It returns True, shifting Current into Previous, only when the
    ''' processed text differs from Current and passes the type's range check.
    ''' </summary>
    Public Function Change(ByVal sIn As String) As Boolean
        Dim nTest As Single
        Dim nIn As Single
        Dim dtCheck As Date

        ' nCurrent holds text throughout; most numeric conversions replace commas with periods
        ' first.
        Dim nCurrent As String = sIn
        If iFunctionType = 23 Then
            ' Intervals 0 and 4 skip the hourly delta and pass the raw input on.
            If (iInterval <> 0) And (iInterval <> 4) Then
                dtCheck = Now
                If dtCheck.Hour = 0 Then ' have cumulative resets, but only once a day
                    nCumulative = 0
                    nCurrent = "0" 'initialize cumulative sensor
                Else
                    dtCheck = Now
                    ' Returning the stored Current makes the later text comparison equal, so
                    ' within the first five minutes of an hour, and on later calls in an hour
                    ' already processed, Change returns False.
                    If dtCheck.Minute < 5 Then
                        nCurrent = sCurrent
                    Else
                        ' A delta below 0 stores "0" and leaves iHour unchanged, so a later call
                        ' in this hour tries again.
                        If iHour <> Now.Hour Then ' have we hit a new hour yet
                            nIn = ValNum(Replace(nCurrent, ",", "."))
                            nTest = nIn - nCumulative
                            If nTest >= 0 Then
                                iHour = Now.Hour
                                nCumulative = nIn
                                nCurrent = CStr(nTest)
                            Else
                                nCurrent = "0" ' to discard modem processing errors
                            End If

                        Else
                            nCurrent = sCurrent
                        End If
                    End If
                End If
            End If
        ElseIf iFunctionType = 29 Then
            ' No comma replacement is done before ValNum here.
            nCurrent = CStr(ValNum(nCurrent) * GallonsPerCount)
        ElseIf iFunctionType = 4 Then
            If iInterval = 0 Then
                ' This follows the same hourly scheme as ChangeDC's type 4 with Interval 0, except
                ' that after minute 5 of a new hour the raw input is passed on rather than
                ' baseline plus reading.
                If iHour = Now.Hour Then ' have we hit a new hour yet

                    sLast = nCurrent
                    nCurrent = CStr(nCumulative + ValNum(Replace(sLast, ",", ".")))

                Else
                    If Now.Hour = 0 Then
                        nCurrent = CStr(nCumulative + ValNum(Replace(sLast, ",", ".")))
                        nCumulative = 0
                        sLast = "0"
                        iHour = 0
                    Else
                        If Now.Minute > 5 Then
                            nCumulative = nCumulative + ValNum(Replace(sLast, ",", "."))

                            iHour = Now.Hour
                            sLast = "0"
                        Else
                            ' here we have a situation when we just got a reset
                            ' (cumulative is dropped to zero), but the current sensor didn't have time to
                            ' reset itself
                            ' workaround is to set the current value to the cumulative value
                            nCurrent = CStr(nCumulative)
                        End If
                    End If

                End If
            ElseIf iInterval = 3 Then
                ' Interval 3 here mirrors Interval above 1 in ChangeDC: a negative baseline is
                ' rebuilt, the first call in hour 0 resets the baseline to the input, and the
                ' input minus the baseline is returned.
                If nCumulative < 0 Then
                    nCumulative = ValNum(Replace(nCurrent, ",", ".")) - ValNum(sCurrent) ' to initialize with some sane value
                    If nCumulative < 0 Then nCumulative = 0
                End If
                Change = True
                nIn = ValNum(Replace(nCurrent, ",", "."))
                If ((Now.Hour = 0) And (iHour <> 0)) Then ' have we hit a new hour yet

                    nCumulative = nIn
                End If
                iHour = Now.Hour
                nCurrent = CStr(nIn - nCumulative)
            End If


        End If
        ' The comparison is on text, so "5" and "5.0" count as different and go on to the range
        ' check.
        If nCurrent <> sCurrent Then
            nIn = ValNum(Replace(nCurrent, ",", "."))
            Select Case iFunctionType
                Case 23
                    ' Type 23 accepts only values from 0 up to but not including 2.2, whereas
                    ' ChangeDC applies no range to type 23.
                    Change = (nIn >= 0) And (nIn < 2.2)
                Case 29
                    Change = True
                Case 13
                    Change = True
                Case 0
                    Change = ((nIn <> 0) And (nIn > -50) And (nIn < 200))
                Case 6
                    Change = ((nIn >= 0) And (nIn <= 100))
                Case 2
                    Change = ((nIn >= 0) And (nIn < 150))
                Case 4
                    Change = (nIn >= 0) And (nIn < 150)
                Case 11
                    Change = True
                Case Else
                    Change = True
            End Select
            If Change Then
                ' Only an accepted value shifts Current into Previous; rejected input leaves both
                ' unchanged.
                sPrevious = sCurrent
                sCurrent = nCurrent
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shifts Current into Previous and reloads it from the source device; type 23 with an interval
    ''' set returns the reading minus cumulative.
    ''' </summary>
    Public Function CurrentDC() As String


        ' The shift happens before the read, so it occurs on every call even if the reading is the
        ' same.
        sPrevious = sCurrent
        If iFunctionType = 23 Then
            If iInterval <> 0 Then
                ' nCumulative is read but not updated, so the subtraction uses whatever baseline
                ' ChangeDC or Change last left; for example, reading 125.5 with baseline 120 gives
                ' "5.5".
                sCurrent = CStr(ValNum(Replace(StripHTML(hs.DeviceString(sSourceDC)), ",", ".")) - nCumulative)
            Else
                sCurrent = CStr(ValNum(Replace(StripHTML(hs.DeviceString(sSourceDC)), ",", ".")))
            End If

        Else
            ' The converted reading is stored without any range check.
            sCurrent = CStr(ValNum(Replace(StripHTML(hs.DeviceString(sSourceDC)), ",", ".")))
        End If
        CurrentDC = sCurrent

    End Function
End Class
