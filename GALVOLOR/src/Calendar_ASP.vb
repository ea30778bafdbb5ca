' Serves the calendar page: it takes the display mode and chart year from a posted form, or the
' year from the ini file on first access, saves them, then passes the request to CalendarASP to
' build the page text.
Option Strict Off
Option Explicit On

Imports GALVOLOR.Common
Imports GALVOLOR.GlobalData
Imports System.Windows.Forms
Imports GALVOLOR.GlobalConstants

Partial Module Calendar_ASP

	Private sSort As String
	Private bAscending As Boolean
	
	Private Const fMAX As Short = 0
	Private Const fSUM As Short = 1
	Private Const fWATER As Short = 2
	Private Const fCUM As Short = 3
	Private Const fAVG As Short = 4
	
	Private bFlash As Boolean
    Private sName As String

	Private oChart As AnnualChart
    Private sChartYear As String
	
    Public Function CalendarPage(ByVal oRequest As Object, ByVal sDevice As String) As String
        Try

            Dim sKey As String
            Dim sDev As String
            sKey = "clientinput"
            ' A non-empty "clientinput" field marks a posted form; both posted values are written
            ' to the ini file for later first visits.
            If hsForm(oRequest, sKey) <> "" Then 'client input form exists
                sKey = "CalendarMode"
                ' Val yields 0 for empty or non-numeric text, so a missing mode becomes 0.
                gCalendarMode = CShort(Val(hsForm(oRequest, sKey))) 'click on mode selector bar

                sKey = "ChartYear"
                sChartYear = hsForm(oRequest, sKey)
                hs.SaveIniSetting("CALENDAR", "ChartYear", sChartYear, "dalraTo.ini")
                hs.SaveIniSetting("CALENDAR", "CalendarMode", CStr(CInt(gCalendarMode)), "dalraTo.ini")
            Else 'initial access to this page, use the last set mode
                ' Only the year is restored; gCalendarMode keeps its current value. Val strips
                ' trailing text, so "2019x" becomes "2019".
                sChartYear = CStr(Val(hs.GetIniSetting("CALENDAR", "ChartYear", "0", "dalraTo.ini")))
            End If
            gCalendarDetail = gCalendarMode
            If sDevice = "" Then
                sDev = ""
            Else
                ' The device name is upper-cased; an empty name stays empty.
                sDev = sDevice.ToUpper
            End If
            CalendarPage = CalendarASP(sDev, gCalendarDays, True, gCalendarMode, oRequest)

            Exit Function

        Catch ex As Exception
            ' Any failure is logged, and the page returns an empty string.
            hsWritelogEx("dalraTo", "CalendarPage", ex.Message)
            CalendarPage = ""
        End Try
    End Function


End Module
