#Region "Imports"
Imports System
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections
Imports System.Collections.Generic
#End Region

''' <summary>
''' Coordinates the EtherRain irrigation controllers. It loads their settings from dalraTo.ini into
''' the GlobalData and RTData arrays, and it switches zones through the per-module objects in
''' RTData.rtoEtherRain. It also discovers controllers with a UDP broadcast and records each reply
''' in the same arrays and in the ini file.
''' </summary>
Public Class EtherRain

#Region " Shared Variables "

    ''' <summary>
    ''' Both UDP endpoints are created anew on each Init_Find call. Because they are declared
    ''' WithEvents, the Handles clause on UDP_AfterReceive attaches to whichever TinyClient is
    ''' currently assigned.
    ''' </summary>
    Private WithEvents UDP_Receive As TinyClient
    Private WithEvents UDP_Send As TinyServer
    ''' <summary>
    ''' This timer bounds how long Init_Find blocks. It is created stopped in InitEtherRain, started
    ''' only for a named search, and stopped by its own Elapsed handler or by a reply whose name
    ''' matches sSearchName.
    ''' </summary>
    Private WithEvents EtherUDPTimer As Timers.Timer

    Private gOperatingStatus() As String

    ''' <summary>
    ''' sSearchName is written by Init_Find and read by UDP_AfterReceive to decide whether a reply
    ''' ends the wait. UDPDateDictionary maps each replying controller name to the time it last
    ''' answered, and Init_Find uses it to refuse repeat searches.
    ''' </summary>
    Private sSearchName As String
    ' used for find API timed wait loop
    Private UDPDateDictionary As DateDictionary

    Private Const POLL_ABORT_MILLISECONDS As Int16 = 5000 ' Controller has five seconds to respond
    Private Const ETHER_TRY_COMMAND_TIMES As Int16 = 2

#End Region

    ''' <summary>
    ''' Runs during start-up. It fills the shared EtherRain settings and the per-module arrays from
    ''' the RAIN8SETUP section, then computes the area limits and prepares the discovery timer. Any
    ''' exception is logged, and the method returns with whatever had been loaded up to that point.
    ''' </summary>
    Public Sub InitEtherRain()

        Dim sProcName As String = "InitEtherRain"
        Dim lStep As Integer
        Dim bIsVirtual As Boolean

        Dim i As Int16
        Dim iMasterNumberOfModules As Int16

        Try
            lStep = 20
            ' In expert mode the hardware interview is skipped and the unit is treated as virtual.
            If RTData.rtbExpertMode Then
                lStep = 30
                bIsVirtual = True
                lStep = 50
            Else
                lStep = 60
                bIsVirtual = InterviewBoolean("Hardware_EtherRain")
                lStep = 80
            End If


            lStep = 110
            ' Settings are read as text with double quotes removed. Val turns the flag into a
            ' number, so any non-zero value enables sending Ether traffic to the log.
            GlobalData.gSendEthertoHsLog = (Val(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "SendEthertoHsLog", "0", "dalraTo.ini"), Chr(34), "")) <> 0)

            lStep = 120
            GlobalData.gEtherNewUnitNumber = Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherNewUnitNumber", "", "dalraTo.ini"), Chr(34), "")

            lStep = 130
            GlobalData.gEtherStatusInterval = Val(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherStatusInterval", "", "dalraTo.ini"), Chr(34), ""))

            lStep = 140
            ' The status counter starts out equal to the configured interval.
            GlobalData.gEtherStatusCount = GlobalData.gEtherStatusInterval
            lStep = 150
            ' The ini key holds a module count, but the RTData value is a zero-based upper bound.
            ' For example, 3 modules gives 2, so the loop below covers indexes 0 to 2. A count of
            ' 0 stays 0, so slot 0 is still loaded.
            iMasterNumberOfModules = Val(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "0", "dalraTo.ini"))
            If iMasterNumberOfModules > 0 Then
                iMasterNumberOfModules -= 1
            End If
            lStep = 151
            RTData.rtiEtherRainMasterUbound = iMasterNumberOfModules

            lStep = 190
            ReDimEtherRain()

            ' The poll option defaults to 2. Only a value of 1 makes AddEtherStatusRequest queue
            ' status requests. The password default is produced by CryptVBS with the same key that
            ' DeCryptVBS uses, so a missing setting still passes through the decrypt path.
            RTData.rtiEtherPollOption = Val(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherPollOption", 2, "dalraTo.ini"), Chr(34), ""))
            RTData.rtsEtherPassword = (DeCryptVBS(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherPassword", CryptVBS("pw", "Ether"), "dalraTo.ini"), Chr(34), ""), "Ether"))
            RTData.rtbEtherRainByIP = (Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherRainByIP", "", "dalraTo.ini"), Chr(34), "") = "1")
            RTData.rtiEtherDelay = Val(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherDelay", "", "dalraTo.ini"), Chr(34), ""))
            ' The global Ether delay is never below 1000. A missing or non-numeric setting reads
            ' as 0 and is raised to 1000.
            If RTData.rtiEtherDelay < 1000 Then
                RTData.rtiEtherDelay = 1000
            End If
            RTData.rtiEtherRainPollOption = GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherRainPollOption", 1, "dalraTo.ini")

            lStep = 200

            ' load up all Ether devices
            For i = 0 To RTData.rtiEtherRainMasterUbound
                lStep = 210
                ' Per-module keys are built by Rain8Key from a base name and the module index.
                ' Port, IP, name and type are stored as text, and all but the port are trimmed.
                GlobalData.gEtherPort(i) = Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherPort", i), "", "dalraTo.ini"), Chr(34), "")
                lStep = 220
                GlobalData.gEtherIP(i) = Trim(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherIP", i), "", "dalraTo.ini"), Chr(34), ""))
                GlobalData.gEtherName(i) = Trim(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherName", i), "", "dalraTo.ini"), Chr(34), ""))
                lStep = 221
                GlobalData.gEtherType(i) = Trim(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherType", i), "", "dalraTo.ini"), Chr(34), ""))
                lStep = 230

                lStep = 240

                lStep = 250

                lStep = 260

                lStep = 270
                ' The per-module delay defaults to 5000 and is held to a minimum of 500. The
                ' operating status starts as "?" until a real status is known.
                GlobalData.gEtherRainDelay(i) = Val(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherRaintDelay", i), "5000", "dalraTo.ini"), Chr(34), ""))
                GlobalData.gEtherRainOperatingStatus(i) = "?"
                lStep = 280

                If GlobalData.gEtherRainDelay(i) < 500 Then
                    lStep = 290
                    GlobalData.gEtherRainDelay(i) = 500
                    lStep = 300

                End If

                lStep = 450

            Next i

            ' This must run after the name array is filled, because DetermineEtherLimits uses
            ' gEtherName(0) to decide whether any module is configured.
            DetermineEtherLimits()

            sSearchName = ""
            UDPDateDictionary = New DateDictionary

            ' The interval is set here and set again in Init_Find, which is the only place the
            ' timer is started.
            Me.EtherUDPTimer = New Timers.Timer()
            With EtherUDPTimer
                .Interval = 2000
                .Stop()
            End With

        Catch ex As Exception
            lStep = 470
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Counts the in-use EtherRain valves in each of the 8 areas and sets rtbEtherInMultipleAreas
    ''' when one unit's valves span more than one area. Both results are reset first, so the method
    ''' can be run again. If the first module name is empty, everything is left at zero or false.
    ''' </summary>
    Private Sub DetermineEtherLimits()

        Dim sProcName As String = "DetermineEtherLimits"
        Dim lStep As Integer

        Dim i As Int16
        Dim iEtherModules As Int16

        Dim modIn As Int16 ' Area number
        ' modColl has one slot per configured module, indexed by unit number minus one. Each slot
        ' holds the first area seen for that unit, and -1 means no area has been seen yet.
        Dim modColl(GlobalData.gEtherName.Length - 1) As Int16 ' An array of the operable Ether Rain modules.  Indexed on i, value is area.
        Dim modOld As Int16 ' Holder for old module number 
        Dim valIn As Int16 ' Valve number
        Dim myUnit As Rain8Device 'Individual Ether Rain unit

        Try
            If GlobalData.gEtherName(0) = "" Then
                RTData.rtbEtherInMultipleAreas = False
                For modIn = 0 To 7
                    RTData.rtiEtherInAreaCount(modIn) = 0
                Next modIn
            Else
                For modIn = 0 To 7
                    RTData.rtiEtherInAreaCount(modIn) = 0
                Next modIn
                For modIn = 0 To modColl.Length - 1
                    modColl(modIn) = -1
                Next modIn
                modOld = -1
                RTData.rtbEtherInMultipleAreas = False
                ' Only dictionary entries whose Version matches RTData.rtsModuleType(6) are
                ' treated as EtherRain. Valves with an area outside 0 to 7, or that are not in
                ' use, are skipped.
                For Each kvp As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8UnitDictionary
                    If kvp.Value.Version = RTData.rtsModuleType(6) Then
                        myUnit = kvp.Value
                        modIn = myUnit.InArea
                        ' Unit is converted with CShort and reduced by one, so unit "1" maps to
                        ' modColl(0).
                        valIn = CShort(myUnit.Unit) - 1
                        If (modIn > -1) And (modIn < 8) Then
                            If myUnit.InUse Then

                                RTData.rtiEtherInAreaCount(modIn) += 1
                                ' For example, if unit 2 has one valve in area 3 and another in
                                ' area 5, the first sets modColl(1) to 3 and the second sets the
                                ' multiple-areas flag.
                                If modColl(valIn) = -1 Then
                                    modColl(valIn) = modIn
                                ElseIf modColl(valIn) <> modIn Then
                                    RTData.rtbEtherInMultipleAreas = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            lStep = 470
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passes straight through to the module object at this index in RTData.rtoEtherRain.
    ''' </summary>
    Public Sub CloseEtherRainPort(ByVal index As Int16)
        RTData.rtoEtherRain(index).CloseEtherRainPort()
    End Sub

    ''' <summary>
    ''' Passes straight through to the module object at this index.
    ''' </summary>
    Public Function EtherRainPortIsOpen(ByVal index As Int16) As Boolean
        Return RTData.rtoEtherRain(index).EtherRainPortIsOpen()
    End Function

    ''' <summary>
    ''' Turns one zone on or off. It looks up the device code in Rain8DeviceDictionary, sends a
    ''' valve or "Off" command through the owning module object, and then queues a status refresh
    ''' for that module. Unknown devices and non-EtherRain devices are logged and ignored.
    ''' </summary>
    Public Sub SetEtherRainZone(ByVal iDC As Int16, ByVal bOn As Boolean, ByVal bNoLog As Boolean, ByVal iDuration As Int16)

        Dim sProcName As String = "SetEtherRainZone"
        Dim lStep As Integer

        Dim mstd As Int16
        Dim valw As Int16
        Dim DCs As String
        Dim DCi As Int16
        Dim myEtherRain As Int16

        Dim sVersion As String
        Dim sUnit As String
        Dim sValve As String
        Dim sPrefix As String
        Dim sKey As String

        Try
            lStep = 50

            ' The device code is the Rain8 house code with the number appended. For example, house
            ' code "A" and iDC 12 give the key "A12".
            DCs = RTData.rtsRain8HouseCode & iDC
            lStep = 60
            ' The device record supplies the module type, unit, valve and the index into
            ' RTData.rtoEtherRain. The rest of the method depends on finding it.
            If GlobalData.Rain8DeviceDictionary.ContainsKey(DCs) Then
                Dim lmod As Rain8Device = GlobalData.Rain8DeviceDictionary(DCs)
                lStep = 70
                With lmod
                    lStep = 80
                    sVersion = .Version
                    lStep = 90
                    sUnit = .Unit
                    lStep = 100
                    sValve = .Valve
                    lStep = 110
                    myEtherRain = .index
                    lStep = 120
                End With
                lStep = 130
            Else
                'diags 8/20
                lStep = 140
                hsWritelog("dalraTo", "SetEtherRainZone: Unable to associate Device " & DCs & " with a EtherRain valve")
                lStep = 150
                Exit Sub
            End If

            lStep = 210
            ' The on/off message is written before the module-type check below, so a device that
            ' is then rejected can still appear in this log. It is written only when not
            ' standalone, when network logging is enabled, and when the caller did not ask to
            ' suppress it.
            If Not RTData.rtbParentIsStandAlone Then

                lStep = 220
                If GlobalData.gLogRain8Net = True And bNoLog = False Then
                    lStep = 230
                    hsWritelog("dalraTo", "Ether Unit " & sUnit & ", Valve " & sValve & " " & DCs & ": " & ZoneName(DCs) & " " & BooleanToOffOn(bOn))
                    lStep = 240
                End If
                lStep = 250

            End If

            ' Commands are sent only to devices whose type equals RTData.rtsModuleType(6), the
            ' same EtherRain test used in DetermineEtherLimits.
            lStep = 260
            'diags 8/20
            If sVersion <> RTData.rtsModuleType(6) Then
                lStep = 270
                hsWritelog("dalraTo", "SetEtherRainZone: Device " & DCs & " is associated with EtherRain Unit " & sVersion & ":" & sUnit & " rather than a EtherRain Device")
                lStep = 280
                Exit Sub

            End If


            lStep = 630

            ' When switching on, the other valves of the same unit that are already on are
            ' counted. The keys "Version:Unit:1" to "Version:Unit:8" are looked up in
            ' Rain8UnitDictionary, and the device being switched is excluded. The count DCi is
            ' only written to the debug log.
            If bOn Then
                lStep = 640
                sPrefix = sVersion & ":" & sUnit & ":"
                lStep = 650
                DCi = 0
                lStep = 660
                For mstd = 1 To 8
                    lStep = 670
                    sKey = sPrefix & mstd
                    lStep = 680
                    If GlobalData.Rain8UnitDictionary.ContainsKey(sKey) Then
                        lStep = 690
                        sKey = GlobalData.Rain8UnitDictionary(sKey).DC
                        lStep = 700
                        ' Each unit entry maps to its device code, and the on state is read from
                        ' that code rather than from the entry itself.
                        If sKey <> DCs And GlobalData.hs.isOn(sKey) Then
                            lStep = 710
                            DCi += 1
                            lStep = 720
                        End If
                        lStep = 730
                    End If
                    lStep = 740
                Next mstd
                lStep = 750
                If RTData.rtbDebugLog Then
                    lStep = 760
                    hsWritelog("dalraTo Debug", "SetEtherRainZone ON, Units On= " & DCi)
                    lStep = 770
                End If
                lStep = 830

                ' Ensure device is set for timed operation or never off
                lStep = 840
                ' The valve number and the duration go to the module object, which owns the actual
                ' sending. The status request follows the send so the next poll reflects the
                ' change.
                RTData.rtoEtherRain(myEtherRain).EtherRainSend(sValve, DCs, iDuration)
                ' Force Ether status refresh
                AddEtherStatusRequest(myEtherRain)

                lStep = 870
            Else
                lStep = 880
                If RTData.rtbDebugLog Then
                    lStep = 890
                    hsWritelog("dalraTo Debug", "SetEtherRainZone OFF")
                    lStep = 900
                End If

                lStep = 910
                ' If the zone is set to go off
                lStep = 920
                ' Off is sent as the literal command "Off" with the same device code and duration
                ' arguments.
                RTData.rtoEtherRain(myEtherRain).EtherRainSend("Off", DCs, iDuration)
                ' Force status refresh
                AddEtherStatusRequest(myEtherRain)
                lStep = 940
            End If

        Catch ex As Exception
            lStep = 1060
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Queues a status poll for one module when the poll option is 1. The queue is locked on its
    ''' SyncRoot, and an index already waiting is not added again, so several switches on one module
    ''' before a poll produce one request.
    ''' </summary>
    Public Sub AddEtherStatusRequest(ByVal index As Int16)

        Dim lockObj As Object

        Dim StatusCollection As Queue

        If RTData.rtiEtherPollOption = 1 Then

            StatusCollection = GlobalData.EtherStatusCollection
            lockObj = StatusCollection.SyncRoot
            SyncLock lockObj
                If Not StatusCollection.Contains(index) Then
                    StatusCollection.Enqueue(index)
                End If
            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Sends the "Find" command through the module object at this index. Any failure is logged
    ''' rather than thrown.
    ''' </summary>
    Public Sub FindEtherModules(ByVal index As Int16)

        Dim sProcName As String = "FindEtherModules"
        Dim lStep As Integer
        Try
            lStep = 20

            lStep = 30

            lStep = 40

            RTData.rtoEtherRain(index).EtherRainSend("Find")
        Catch ex As Exception
            lStep = 60
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Broadcasts a discovery request and listens for replies. With a module name, the call blocks
    ''' until that name answers or the 2000 ms timer elapses. With no name, it returns right after
    ''' sending, because the timer was never started.
    ''' </summary>
    Public Sub Init_Find(Optional ByVal sWaitForModuleName As String = "")

        Const DENY_DUPLICATE_FIND_SECONDS As Integer = 30

        Dim sProcName As String = "Init_Find"
        Dim lStep As Integer

        Dim sEtherIP As String = ""
        Dim EtherIP As String = ""
        Dim sEtherClientPort As String = ""

        Dim i As Integer
        Dim iEtherClientPort As Integer

        Try

            ' Find: 
            ' Initiate global struct variables
            ' Send request
            ' Start timer
            ' During timer:
            ' If repsonse:
            ' - set globals
            ' - save to ini
            ' - change search criteria
            ' If timer lapse:
            ' - if search criteria done already, stop looking
            ' else start again

            ' Release 2.7.6.8 Fix for duplicate HS devices Creation
            If sWaitForModuleName <> "" AndAlso UDPDateDictionary.ContainsKey(sWaitForModuleName) Then
                ' A name that answered less than 30 seconds ago is not searched again. For
                ' example, a reply 20 seconds earlier gives a DateDiff of 20, and the call returns
                ' without sending.
                If DateDiff("s", UDPDateDictionary(sWaitForModuleName), Now) < DENY_DUPLICATE_FIND_SECONDS Then
                    Exit Sub
                End If
            End If

            ' The search name must be set before the broadcast, because a reply can arrive on
            ' another thread while this method is still waiting.
            sSearchName = sWaitForModuleName

            If sWaitForModuleName <> "" Then
                With EtherUDPTimer
                    .Interval = 2000
                    .Start()
                End With
            End If

            lStep = 60
            ' Every slot is marked 1 before the broadcast. UDP_AfterReceive sets a slot to 2 when
            ' a matching or new controller answers.
            For i = 0 To RTData.rtiEtherRainMasterUbound
                GlobalData.gEtherRainFound(i) = 1 'signifies new module to be found
            Next i

            sEtherIP = GlobalData.gHostIP
            lStep = 51
            ' The broadcast address comes from the ini file and defaults to 255.255.255.255.
            Dim EtherBroadcast As String = Trim(Replace(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherBroadcast", "255.255.255.255", "dalraTo.ini"), Chr(34), ""))

            ' The receiver is bound to any local address with port 0, and the port it actually
            ' uses is then read back from ClientPort.
            UDP_Receive = New TinyClient()
            UDP_Receive.Start(New IPEndPoint(IPAddress.Any, 0))
            iEtherClientPort = UDP_Receive.ClientPort

            UDP_Receive.ServerAddress = IPAddress.Parse(sEtherIP)

            ' The request is sent to port 8089 at the broadcast address. The sender's LocalPort is
            ' set to the receiver's port.
            UDP_Send = New TinyServer()
            UDP_Send.Client = (New IPEndPoint(IPAddress.Parse(EtherBroadcast), 8089))
            UDP_Send.LocalPort = iEtherClientPort

            UDP_Send.SendMessage("eviro_id_request1")


            ' Waits in 100 ms steps until the timer is stopped, either by its Elapsed handler or
            ' by UDP_AfterReceive.
            While EtherUDPTimer.Enabled
                System.Threading.Thread.Sleep(100)
            End While

        Catch ex As Exception
            lStep = 130
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stopping on the first Elapsed event limits the Init_Find wait to a single interval.
    ''' </summary>
    Private Sub EtherUDPTimer_Tick(sender As Object, eventArgs As EventArgs) Handles EtherUDPTimer.Elapsed
        EtherUDPTimer.Stop()
    End Sub

    ''' <summary>
    ''' Parses one discovery reply. Three space-led markers are located: " p" for the port, " n" for
    ''' the name and " t" for the type. The controller is matched to an existing slot or given a new
    ''' one, its values are saved to the arrays and the ini file, and a matching search is released.
    ''' </summary>
    Private Sub UDP_AfterReceive(ByVal sender As Object, ByVal e As System.EventArgs) Handles UDP_Receive.AfterReceive
        '
        ' R_Cmd: muse be "Cmd=0x80" for a response
        ' To_port: Port to direct response (usually) to
        ' Name: Ether Rain Name
        ' From_port: Ether Rain Port
        ' E_Type: Ether Rain Type ("0x04" is a four port unit)

        Dim sProcName As String = "EtherRain AfterReceive"
        Dim lStep As Integer = 0

        ' The InStr results are 1-based positions of each marker's leading space, and 0 means the
        ' marker is absent.
        Dim myUDPresponse As String = UDP_Receive.Message
        Dim E_ToPort As Integer = InStr(myUDPresponse, " p")
        Dim E_FromPort As Integer = InStr(myUDPresponse, " t") ' position of the Ether Rain type
        Dim E_Name As Integer = InStr(myUDPresponse, " n")

        Dim thisEtherRainName_FromPort As String = ""
        Dim thisEtherRainName_ToPort As String = ""
        Dim thisEtherRainName_IP As String = UDP_Receive.RemoteAddress
        Dim thisEtherRainName_Name As String = ""
        Dim thisEtherRainName_Type As String = ""

        Dim EtherRainName_modIn As Int16 ' Holder for UDP returned module number 
        Dim bEtherFound As Boolean = False
        Dim i As Int16

        Try

            ' Replies that arrive while initialization is active are ignored entirely.
            If Not RTData.rtbInitializationActive Then

                If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "EtherUDP_AfterReceive Port=" & E_ToPort & ", Response=" & myUDPresponse)

                ' Each field runs from just after its marker to the next space, and it is kept
                ' only if that space exists. For "A pX=12 B", the marker is at 2, the field starts
                ' at 4, the next space is at 8, and Substring(3, 4) gives "X=12".
                If E_ToPort > 0 Then
                    E_ToPort = E_ToPort + 2 ' Moves the pointer ahead past the " p" to the first character of the port
                    Dim iFind = InStr(E_ToPort, myUDPresponse, " ")
                    If iFind > 0 Then
                        thisEtherRainName_ToPort = myUDPresponse.Substring(E_ToPort - 1, iFind - E_ToPort)
                        E_ToPort = InStr(thisEtherRainName_ToPort, "=")
                        If E_ToPort > 0 Then
                            ' The text after "=" is kept. In "X=12" the "=" is at 1-based position
                            ' 2, so Substring(2) gives "12". E_ToPort now holds that position, and
                            ' the check below depends on it.
                            thisEtherRainName_ToPort = thisEtherRainName_ToPort.Substring(E_ToPort)
                        End If
                    End If
                End If

                If E_Name > 0 Then
                    E_Name = E_Name + 2 ' Moves the pointer ahead past the " n" to the first character of the name
                    Dim iFind = InStr(E_Name, myUDPresponse, " ")
                    If iFind > 0 Then
                        thisEtherRainName_Name = myUDPresponse.Substring(E_Name - 1, iFind - E_Name)
                        E_Name = InStr(thisEtherRainName_Name, "=")
                        If E_Name > 0 Then
                            thisEtherRainName_Name = thisEtherRainName_Name.Substring(E_Name)
                        End If
                    End If
                End If

                ' The type field follows the same steps as the port, but it keeps exactly three
                ' characters after "=".
                If E_FromPort > 0 Then
                    E_FromPort = E_FromPort + 2 ' Moves the pointer ahead past the " t" to the first character of the EtherRain type
                    Dim iFind = InStr(E_FromPort, myUDPresponse, " ")
                    If iFind > 0 Then
                        thisEtherRainName_Type = myUDPresponse.Substring(E_FromPort - 1, iFind - E_FromPort)
                        E_FromPort = InStr(thisEtherRainName_Type, "=")
                        If E_FromPort > 0 Then
                            thisEtherRainName_Type = thisEtherRainName_Type.Substring(E_FromPort, 3)
                        End If
                    End If
                End If


                ' The reply is processed only if the " p" marker was found and either no space
                ' followed it or its field contained "=". In both cases E_ToPort is still above
                ' zero.
                If E_ToPort > 0 Then

                    ' Slots are matched by IP address or by name, depending on the EtherRainByIP
                    ' setting, and the first match wins.
                    If RTData.rtbEtherRainByIP Then
                        For i = 0 To GlobalData.gEtherName.Length - 1
                            If thisEtherRainName_IP = GlobalData.gEtherIP(i) Then
                                GlobalData.gEtherRainFound(i) = 2
                                bEtherFound = True
                                EtherRainName_modIn = i
                                Exit For
                            End If
                        Next i
                    Else
                        For i = 0 To GlobalData.gEtherName.Length - 1
                            If thisEtherRainName_Name = GlobalData.gEtherName(i) Then
                                GlobalData.gEtherRainFound(i) = 2
                                bEtherFound = True
                                EtherRainName_modIn = i
                                Exit For
                            End If
                        Next i
                    End If
                    ' For an unmatched controller, the module count is read from the ini file
                    ' again. It is treated as 0 when slot 0 has no name, then raised by one. The
                    ' new last index becomes the slot. For example, a stored count of 2 gives a
                    ' count of 3 and slot 2.
                    If bEtherFound = False Then
                        ' New ethermegasystemandrain

                        i = Val(GlobalData.hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "0", "dalraTo.ini"))
                        ' With no named module, slot 0 is reused instead of adding a slot after
                        ' it.
                        If GlobalData.gEtherName(0) = "" Then i = 0 ' Array no status
                        i += 1
                        RTData.rtiEtherRainMasterUbound = i - 1 ' but keep a zero based number for array
                        EtherRainName_modIn = RTData.rtiEtherRainMasterUbound
                        GlobalData.hs.SaveIniSetting("RAIN8SETUP", "EtherRainModules", i, "dalraTo.ini")
                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "EtherUDP_AfterReceive New Name Count=" & i)
                    End If
                    'Save ini file for persistence
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", Rain8Key("EtherName", EtherRainName_modIn), thisEtherRainName_Name, "dalraTo.ini")
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", Rain8Key("EtherPort", EtherRainName_modIn), thisEtherRainName_ToPort, "dalraTo.ini")
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", Rain8Key("EtherType", EtherRainName_modIn), thisEtherRainName_Type, "dalraTo.ini")
                    GlobalData.hs.SaveIniSetting("RAIN8SETUP", Rain8Key("EtherIP", EtherRainName_modIn), thisEtherRainName_IP, "dalraTo.ini")
                    ' The ini keys are written first. ReDimEtherRain runs after the upper bound
                    ' changes and before the arrays are written at the chosen index.
                    ReDimEtherRain()
                    GlobalData.gEtherName(EtherRainName_modIn) = thisEtherRainName_Name
                    GlobalData.gEtherPort(EtherRainName_modIn) = thisEtherRainName_ToPort
                    GlobalData.gEtherType(EtherRainName_modIn) = thisEtherRainName_Type
                    GlobalData.gEtherIP(EtherRainName_modIn) = thisEtherRainName_IP

                    GlobalData.gEtherRainFound(EtherRainName_modIn) = 2

                    lStep = 750
                    If RTData.rtbDebugLog Then
                        lStep = 760
                        hsWritelog("dalraTo Debug", "EtherUDP_AfterReceive " & thisEtherRainName_Name & "|" & thisEtherRainName_IP & "|" & thisEtherRainName_ToPort & "|" & thisEtherRainName_Type)
                        lStep = 770
                    End If

                    ' A reply whose name equals the current search name stops the timer, which
                    ' ends the wait loop in Init_Find.
                    If sSearchName = thisEtherRainName_Name Then
                        EtherUDPTimer.Stop()
                    End If

                    ' Unnamed replies are not timestamped. A named one records the current time,
                    ' and Init_Find uses that time to refuse repeat searches within 30 seconds.
                    If thisEtherRainName_Name <> "" Then
                        SyncLock UDPDateDictionary.SyncRoot
                            lStep = 771
                            If UDPDateDictionary.ContainsKey(thisEtherRainName_Name) Then
                                lStep = 772
                                UDPDateDictionary(thisEtherRainName_Name) = Now
                                lStep = 773
                            Else
                                lStep = 774
                                UDPDateDictionary.Add(thisEtherRainName_Name, Now.ToString)
                                lStep = 775
                            End If
                        End SyncLock
                    End If

                End If

            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try
    End Sub

    ' Test code current not actioned
    Public Sub SendEtherRainTestPattern()

        ' Sends every EtherRain unit the next test valve with duration "1" and then a "Status"
        ' command, while counting the cycles in globals.
        Dim sProcName As String = "SendEtherRainTestPattern"
        Dim lStep As Integer

        Dim kvp As KeyValuePair(Of String, Rain8Device)

        Try
            lStep = 20
            If RTData.rtbDebugLog Then
                lStep = 30
                hsWritelog("dalraTo Debug", "SendEtherRainPattern " & GlobalData.gEtherStatusCount & ", Valve=" & GlobalData.gTestValve & ", Cycles=" & GlobalData.gTestCycles)
                lStep = 40
            End If

            ' The test valve steps from 1 to 8 and wraps, so 8 becomes 9 and is reset to 1.
            GlobalData.gTestValve += 1
            If GlobalData.gTestValve > 8 Then GlobalData.gTestValve = 1
            GlobalData.gTestCycles += 1
            lStep = 60
            For Each kvp In GlobalData.Rain8UnitDictionary
                With kvp.Value
                    lStep = 70
                    ' Only entries for valve "1" are used, so each unit is addressed once and not
                    ' once per valve. The index selects the module object.
                    If .Valve = "1" And .Version = RTData.rtsModuleType(6) Then
                        If RTData.rtbDebugLog Then
                            hsWritelog("dalraTo Debug", "SendEtherRainTestPattern to " & .index.ToString)
                        End If
                        RTData.rtoEtherRain(.index).EtherRainSend(GlobalData.gTestValve, "", "1")
                        lStep = 180

                        ' Force status refresh
                        RTData.rtoEtherRain(.index).EtherRainSend("Status")
                        lStep = 190

                    End If
                End With
                lStep = 210
            Next
        Catch ex As Exception
            lStep = 230
            hsWritelogEx("dalraTo", sProcName, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' If every module's send queue is empty, it starts a new test pattern. Otherwise, modules not
    ''' currently sending get an EtherRainSend call with Nothing, and no new pattern is sent.
    ''' </summary>
    Public Sub EtherRainCommunicationTest()
        ' not actioned

        Dim QAllEmpty As Boolean = True
        Dim BAnyBusy As Boolean = False
        ' QAllEmpty is combined with And across all modules, so one non-empty queue makes it
        ' False.
        For x As Int32 = 0 To RTData.rtiEtherRainMasterUbound
            With RTData.rtoEtherRain(x)
                QAllEmpty = (.SendQueueIsEmpty) And QAllEmpty
                BAnyBusy = (.IsBusySending) Or BAnyBusy
            End With
        Next
        If (QAllEmpty) Then
            SendEtherRainTestPattern()
        Else
            For x As Int32 = 0 To RTData.rtiEtherRainMasterUbound
                With RTData.rtoEtherRain(x)
                    If (Not .IsBusySending) Then
                        .EtherRainSend(Nothing)
                    End If
                End With
            Next
        End If

    End Sub


End Class
