' Renders the touch-screen zone strip as HTML. TouchLEDRow emits one small coloured LED image per
' zone, each wrapped in a link that scrolls to that zone. When RTData.rtiVersion is 2, it also
' embeds the per-zone summary table that ZoneSetupInfo builds. Both functions read zone settings
' from RTData and device state from GlobalData.hs, and both take the FastString Value before
' disposing it. TouchLEDRow also stores each zone's freshly read status in iZoneStatus. On any
' exception, either function logs under "dalraTo" and returns an empty string, so callers get
' either full markup or nothing.
Imports HomeSeerAPI
Imports Scheduler
Imports System.Drawing

Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.Reflection
Imports System.Net.Sockets
Imports System.Math
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient


Partial Module TouchASP

#Region "Touch ASP"
    ''' <summary>
    ''' Returns the LED strip markup: one table row of zones when there are 40 or fewer, otherwise
    ''' two rows split near the middle, each row led by a blank spacer cell.
    ''' </summary>
    Private Function TouchLEDRow() As String

        Const FunctionName = "TouchLEDRow"
        Try
            ' Vertical pixel offset of the absolutely positioned strip.
            Const YSTART = 175
            Dim sb As New FastString
            Dim s As String
            Dim iStatus As Int16
            Dim iTopLoop As Int16
            Dim iRow As Int16
            Dim iBottomLoop As Int16
            ' Zones-per-row cap; the strip is limited to twice this many client positions.
            Dim iMaxColumns As Int16 = 40
            Dim iTopStart As Int16
            Dim iZone As Int16
            Dim imgSource As String
            Dim sStatus As String
            Dim iHS_Zone As Int32
            Dim Name As String
            Dim ZoneLed As String
            Dim sDescription As String
            Dim sHeader As String
            Dim sFooter As String
            Dim objDevice As Object
            Dim sImage As String
            sImage = "<img  border='0' src = '/dalraTo/Images/led-"

            Using sb

                sb.Add("<div id='led' style='position: absolute; top:" & YSTART & "px; width: 800;'><table align='center' border='0' cellpadding='0' cellspacing='0'>")

                'add in the header
                sb.Add("<td height='13' align='center'>")
                sb.Add("<img src='/dalraTo/Images/Sensors/blank1.gif' width='21' height='13'>")
                sb.Add("</td>")

                'create top row
                If iZoneClientUbound > iMaxColumns * 2 Then
                    iBottomLoop = iMaxColumns * 2
                Else
                    iBottomLoop = iZoneClientUbound
                End If

                ' Sets where the first row breaks: with 40 or fewer zones it never breaks,
                ' otherwise it ends after iTopStart+1 cells. For example, ubound 50 gives
                ' iTopStart 25, so iRow 0 to 25 (26 LEDs) go on row one and 26 to 50 go on row
                ' two. Converting the division to Int16 rounds, so 51/2 gives 26.
                If iBottomLoop <= iMaxColumns Then
                    iTopStart = iBottomLoop
                Else
                    iTopStart = iBottomLoop / 2
                End If

                'create top row
                For iRow = 0 To iBottomLoop
                    ' iTopLoop counts cells in the current row; once it passes iTopStart, the row
                    ' is closed and a new one opens with its own spacer cell.
                    If iTopLoop > iTopStart Then
                        sb.Add("</td></tr>" & "<tr><td height='13' align='center'>")
                        sb.Add("<img src='/dalraTo/Images/Sensors/blank1.gif' width='21' height='13'>")
                        iTopLoop = 0
                    End If
                    iTopLoop += 1
                    ' Maps the client position to a server zone index, which drives every RTData
                    ' lookup and the picture file name.
                    iZone = iZoneMapFromClient(iRow)
                    iStatus = GlobalData.hs.DeviceStatus(RTData.rtsZoneDeviceCode(iZone))
                    ' Stores the freshly read status in the shared iZoneStatus array, indexed by
                    ' server zone.
                    iZoneStatus(iZone) = iStatus

                    ' Status 17 shows red and 2 shows green; any other value shows yellow when the
                    ' zone's auto-disable flag is set, otherwise blue.
                    If iStatus = 17 Then
                        imgSource = "red"
                    ElseIf iStatus = 2 Then
                        imgSource = "green"
                    Else
                        If RTData.rtbZoneAutoDisable(iZone) Then
                            'change to semi-automatic
                            imgSource = "yellow"
                        Else
                            imgSource = "blue"
                        End If
                    End If

                    ' DeviceExists gives -1 when no device matches the code, which yields the
                    ' Unknown label; otherwise the name comes from the HS3 API or from the device
                    ' object's name property.
                    iHS_Zone = GlobalData.hs.DeviceExists(RTData.rtsZoneDeviceCode(iZone))
                    If iHS_Zone > -1 Then
                        objDevice = GlobalData.hs.GetDevice(iHS_Zone)
                        If GlobalData.HS3 Then
                            Name = GlobalData.oHS.Device_Name(objDevice)
                        Else
                            Name = objDevice.name
                        End If
                    Else
                        Name = "Unknown"
                    End If
                    sHeader = " onMouseOver=""return showStatus('" & Name & "');"""
                    ' Encodes the name before it goes into the title and alt attributes below.
                    Name = HttpUtility.HtmlEncode(Name)
                    sFooter = " onMouseOut=""return showStatus(' ');"""

                    sb.Add("<td height='13' align='center'>")

                    ' The link passes the client position, not the server zone, to the page's
                    ' scrollto script.
                    sb.Add("<div>" & "<a class='p2' href=""javascript:scrollto('" & iRow & "')"" title='" & Name & "'>")
                    sb.Add(sImage & imgSource & ".gif' alt='" & Name & "' name='Y" & iRow & "' width='13' height='13' title='" & Name & "' />")

                    ' Larger zone picture named Z plus the server zone index, styled by the
                    ' 'large' class.
                    sb.Add("<img src='" & sButtonPath & "Z" & iZone & ".jpg' alt='" & Name & "' width='200' height='150' class='large' title='" & Name & "' />")
                    ' Only version 2 embeds the ZoneSetupInfo table, which adds further device
                    ' lookups for every zone.
                    If RTData.rtiVersion = 2 Then
                        sb.Add("<span class='comment'>" & ZoneSetupInfo(iZone) & "</span>")
                    End If
                    sb.Add("</a></div>" & "</td>")
                Next iRow

                sb.Add("</table></div>")
                ' Value is read before disposal; the Using block disposes the builder again on
                ' exit.
                TouchLEDRow = sb.Value
                sb.Dispose()
                sb = Nothing
            End Using

        Catch ex As Exception
            Call Common.hsWritelogEx("dalraTo", FunctionName, ex.Message)
            ' A failure on any single zone discards the whole strip.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a 200-pixel-wide table for one server zone: a header with the displayed device code
    ''' and name, then rows for auto time, manual time, soil moisture, last run and projected run.
    ''' </summary>
    Private Function ZoneSetupInfo(ByVal iZoneServer As Int16) As String
        Dim DateTime() As String
        Dim iZoneTable As Int16
        Dim sZoneDevice As String
        Dim iHS_Zone As Int32
        Dim objDevice As Object
        Dim Name As String
        Dim iTimeSlot As Int16
        Const FunctionName = "ZoneSetupInfo"

        Try
            Dim sb As New FastString
            Dim sData As String

            Using sb
                With sb
                    iZoneTable = RTData.rtiZoneArea(iZoneServer)
                    ' Only zone areas 0 to 7 get a time-slot lookup; any other area falls back to
                    ' slot 0 when indexing the monthly duration table.
                    If iZoneTable >= 0 And iZoneTable <= 7 Then
                        iTimeSlot = LastValidTimeSlot(iZoneTable)
                    Else
                        iTimeSlot = 0
                    End If

                    .Add("<table width='200' border='5'>")
                    sZoneDevice = RTData.rtsZoneDeviceCode(iZoneServer)
                    iHS_Zone = GlobalData.hs.DeviceExists(sZoneDevice)

                    If iHS_Zone = -1 Then
                        Name = "Unknown"
                    Else
                        objDevice = GlobalData.hs.GetDevice(iHS_Zone)

                        If GlobalData.HS3 Then
                            Name = GlobalData.oHS.Device_Name(objDevice)
                        Else
                            Name = objDevice.name
                        End If
                    End If

                    .Add(HTMLIncludes.FormatCell(DisplayDC(sZoneDevice) & "&nbsp;&nbsp;" & Name, GlobalData.TABLEHEADER, "2", "Center"))
                    .Add("</tr><tr>")

                    'Auto time
                    .Add(HTMLIncludes.FormatCell("Auto Time", GlobalData.TABLEROWODD, "1", "Left"))
                    .Add(HTMLIncludes.FormatCell(RTData.rtiZoneDurationMonth(iTimeSlot, iZoneServer) & " minutes", GlobalData.TABLEROWODD, "1", "left"))

                    .Add("</tr><tr>")
                    'Manual time
                    .Add(HTMLIncludes.FormatCell("Manual Time", GlobalData.TABLEROWODD, "1", "Left"))
                    .Add(HTMLIncludes.FormatCell(RTData.rtiZoneManualDuration(iZoneServer) & " minutes", GlobalData.TABLEROWODD, "1", "left"))

                    .Add("</tr><tr>")
                    'Soil mositure
                    .Add(HTMLIncludes.FormatCell("Soil Mositure", GlobalData.TABLEROWODD, "1", "Left"))
                    ' Shows the calculated moisture fraction as a whole percent, so 0.456 becomes
                    ' 46%.
                    .Add(HTMLIncludes.FormatCell(Math.Round(RTData.rtnZoneCalculatedMoistureLevel(iZoneServer) * 100) & "%", GlobalData.TABLEROWODD, "1", "left"))

                    .Add("</tr><tr>")
                    'Last run
                    DateTime = FormatDate(GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZoneServer)), iZoneServer, False)
                    .Add(HTMLIncludes.FormatCell("Last Run", GlobalData.TABLEROWODD, "1", "Left"))
                    ' FormatDate must return two parts, shown on separate lines; a shorter result
                    ' throws, and the function then returns empty.
                    .Add(HTMLIncludes.FormatCell(DateTime(0) & "<br>" & DateTime(1), GlobalData.TABLEROWODD, "1", "left"))

                    .Add("</tr><tr>")
                    'projected
                    DateTime = FormatDate(GlobalData.dZoneAutoTime(iZoneServer), iZoneServer, False)
                    .Add(HTMLIncludes.FormatCell("Projected", GlobalData.TABLEROWODD, "1", "Left"))
                    ' The projected time comes from GlobalData.dZoneAutoTime for this zone and is
                    ' formatted like Last Run.
                    .Add(HTMLIncludes.FormatCell(DateTime(0) & "<br>" & DateTime(1), GlobalData.TABLEROWODD, "1", "left"))


                    .Add("</tr></table>")
                    ZoneSetupInfo = .Value

                    .Dispose()
                    sb = Nothing
                End With
            End Using
        Catch ex As Exception
            Call Common.hsWritelogEx("dalraTo", FunctionName, ex.Message)
            ' Returns empty on failure, so the version-2 comment span in TouchLEDRow is left empty
            ' instead of aborting the strip.
            Return ""
        End Try

    End Function

#End Region

End Module
