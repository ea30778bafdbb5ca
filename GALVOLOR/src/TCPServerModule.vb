' Holds server settings and flags shared with the rest of the program, a timestamped debug writer
' and the tray status reply. TrayPage optionally acknowledges the notify message, then returns
' TrayASP's CRLF-separated key=value lines.
Imports System.IO

Module TCPServerModule
    Public TCPtso As TextWriter
    Public sServerMsg As String
    Public sRequestID As String

    ' Server data
    Public gServerPort As String
    Public gServerPath As String
    Public gServerPluginPath As String

    Private Function ShowStatusPage(ByVal Rq, ByVal re) As String

        Return "<HTML>Status Page Not Yet Available</HTML>"
    End Function
    ''' <summary>
    ''' Writes nothing until TCPtso is assigned. Each line starts with the local date-time and its
    ''' tick count, then " | ".
    ''' </summary>
    Public Sub TCPtsoWriteLine(ByVal s As String)
        If TCPtso IsNot Nothing Then
            TCPtso.WriteLine(Now & "." & Now.Ticks & " | " & s)
        End If
    End Sub

    Public iNumberOfOpenSockets As Short
    Public Const NUMBER_OF_SOCKETS As Short = 50
    Public iNumberOfOpenedSockets As Long
    Public iNextSocket As Short

    Public bTCPDebug As Boolean
    Public bTCPServer As Boolean

    Public LoginDictionary As Dictionary(Of String, String)

    ''' <summary>
    ''' oRequest is late-bound, so any object with a QueryString member that takes a name works;
    ''' errors are logged and yield an empty reply.
    ''' </summary>
    Public Function TrayPage(ByVal oRequest As Object) As String

        Dim ASPPage As String
        Dim sAcknowledge As String
        Dim iAcknowledge As Integer

        Try

            sAcknowledge = oRequest.QueryString("Acknowledge")
            ' A missing or empty value, or anything other than "true" in any letter case, leaves
            ' the message unacknowledged.
            If sAcknowledge = "" Then
                iAcknowledge = 0
            ElseIf sAcknowledge.ToLower <> "true" Then
                iAcknowledge = 0
            Else
                iAcknowledge = 1
            End If

            If iAcknowledge Then
                gClearNotifyMessage = True
            End If

            ' Also acts on a gClearNotifyMessage already True before this request; both flags end
            ' up False.
            If gClearNotifyMessage Then
                gNotifyMessage = False
                gClearNotifyMessage = False
            End If

            ASPPage = TrayASP()

40:         TrayPage = ASPPage

        Catch ex As Exception
80:         hsWritelog("dalraTo", "TrayPage")
            TrayPage = ""
        End Try

    End Function

    ''' <summary>
    ''' Example with a valid next zone and the device on: Next=&lt;zone code&gt;, Status=on,
    ''' Zone=&lt;last zone&gt;, then Message= with the last notify text only while gNotifyMessage is
    ''' True. Exit=True and Restart=True lines come first when set, and no CRLF ends the last line.
    ''' </summary>
    Public Function TrayASP() As String
        Dim s As String

        Try
            Using oFS As New FastString

                If rtbExit Then
                    oFS.Add("Exit=True")
                    oFS.Add(vbCr & vbLf)
                End If
                If rtbRestart Then
                    oFS.Add("Restart=True")
                    oFS.Add(vbCr & vbLf)
                End If

                ' An index below 0 or above rtiZoneUbound means no zone is scheduled, so fixed
                ' placeholder values are sent.
                If rtiNextScheduledZone < 0 Or rtiNextScheduledZone > rtiZoneUbound Then
                    oFS.Add("Next=No Zone Setup")
                    oFS.Add(vbCr & vbLf)
                    oFS.Add("Status=" & "off")
                    oFS.Add(vbCr & vbLf)
                    oFS.Add("Zone=")
                Else
11:                 oFS.Add("Next=" & rtsZoneDeviceCode(rtiNextScheduledZone))
12:                 oFS.Add(vbCr & vbLf)
13:                 If hs.DeviceStatus(rtsHouseCode & 53) = DeviceStatus.ON_ Then
                        oFS.Add("Status=" & "on")
                    Else
                        oFS.Add("Status=" & "off")
                    End If
15:                 oFS.Add(vbCr & vbLf)
16:                 oFS.Add("Zone=" & rtsLastZoneOn)
                End If
17:             oFS.Add(vbCr & vbLf)
18:             oFS.Add("Message=")
19:             If gNotifyMessage Then
20:                 oFS.Add(rtsLastNotifyMessage)
21:
                End If

160:            s = oFS.Value
                oFS.Dispose()
            End Using
            TrayASP = s
        Catch ex As Exception
190:        hsWritelogEx("dalraTo", "TrayASP", ex.Message)
            TrayASP = ""
        End Try
    End Function
End Module
