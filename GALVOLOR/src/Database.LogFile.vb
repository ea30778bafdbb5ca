' Builds the HTML rows of a log page from the Log table and removes device records from tblDevice.
' LogFile first settles the sort direction, the sort columns and the start date, and can empty the
' Log table. It then runs one SELECT against whichever of SQLite, SQL Server, MySQL or OleDb the
' UseSQLite, UseSQL and UseMySQL flags select, checked in that order. Each branch writes a header
' row and then one shaded row per record into a FastString. DeleteDeviceFromDB builds a quoted
' DELETE statement and passes it to ExecuteCommand.
Imports Scheduler
Imports System.Math

Imports Mono.Data.Sqlite  'sqlite .NET 4.0 version, requires libsqlite3.dll
Imports System.Data.SqlClient 'for Microsoft SQL Server
Imports MySql.Data.MySqlClient 'for MySQL

Partial Module Database

    ''' <summary>
    ''' Returns only table rows, without the surrounding table tag. The header row comes first, then
    ''' one row per Log record dated after the start date. Any exception returns an empty string, so
    ''' callers never get a partial table.
    ''' </summary>
    Function LogFile(ByVal sClear As String, ByVal sDate As String, ByVal sSort As String, ByVal bAscending As Boolean) As String
        Dim Result As String = ""
        ' Holds the two row colours. The index i flips between 0 and 1 to pick one, so rows that
        ' belong together share a shade.
        Dim sColor(1) As String
        Dim sSQL As String = ""
        Dim bStatus As Boolean
        ' Tracks the previous row's device code and ON state. A change in either starts a new
        ' shading group, depending on the sort.
        Dim sLastDevice As String = ""
        Dim sDonor As String
        ' Holds the colour for the current shading group, and starts as sColor(0) before any row
        ' is read.
        Dim sColorPointer As String = ""
        Dim sAD As String
        Dim sIndex As String

        Dim i As Integer
        Try
            'if bascending is true, sortorder = DESC, else sortorder = ASC
            If bAscending = True Then
                sAD = "DESC"
            Else
                sAD = "ASC"
            End If

            ' Only the two exact strings "Status,ID" and "Device,ID" reach the ORDER BY clause;
            ' any other value, including an empty one, falls back to ID. This keeps caller text
            ' out of the SQL.
            If sSort <> "Status,ID" And sSort <> "Device,ID" Then
                sIndex = "ID"
            Else
                sIndex = sSort
            End If

            'clear table if specified
            Result = ""
            ' The first row usually flips i, so the first group normally gets sColor(1). For
            ' example, under the default sort, devices A, A, B give EVEN, EVEN, ODD.
            sColor(0) = TABLEROWODD
            sColor(1) = TABLEROWEVEN
            i = 0
            sColorPointer = sColor(i)
            ' Any non-empty sClear empties the whole Log table before the query runs. The page
            ' then shows only the header row unless new records arrive in between.
            If sClear <> "" Then
                ExecuteCommand("DELETE FROM Log")
            End If

            Dim dStartDate As DateTime

            ' A blank or unparseable sDate falls back to seven days before the current time. A
            ' parseable one is used as given.
            If Not IsDate(sDate) Then
                dStartDate = CDate(CStr(DateAdd(DateInterval.Day, -7, Now)))
            Else
                dStartDate = CDate(sDate)
            End If

            ' The direction is added after every column in the list. For sIndex "Status,ID" and
            ' sAD "DESC", the Replace gives "Status DESC,ID" and the tail adds " DESC", giving
            ' "Status DESC,ID DESC". For "ID" it gives "ID DESC".
            sSQL = "SELECT SampleDate,Device,Status FROM Log WHERE " + SQLDateWhereGT(dStartDate) + " ORDER BY " + Replace(sIndex, ",", " " & sAD & ",") + " " + sAD

            ' All four branches write identical HTML and differ only in their connection, command
            ' and reader types. A change to the row layout or shading must be made in all four.
            If UseSQLite Then
                'open connection
                Using sqlCN As New SqliteConnection
                    'read all records
                    Using sqlCMD As New SqliteCommand(sSQL, sqlCN)
                        ' Only the SQLite connection adds version, pooling and synchronous
                        ' settings. The other providers take DBProvider and gTemperatureDatabase
                        ' unchanged.
                        sqlCN.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        sqlCN.Open()
                        Using sqlDR As SqliteDataReader = sqlCMD.ExecuteReader()

                            'write the table
                            Using oHTML As New FastString
                                With oHTML
                                    .Add("<tr>")
                                    ' The header buttons and the hidden Page field post back with
                                    ' the page form. The Valve column shows the device code and
                                    ' the Location column shows the looked-up device name.
                                    .Add(FormatCell(sCell:="<input type='submit' name='Time' value='Time'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Valve' value='Valve'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add(FormatCell(sCell:="<b>Location</b><input type='hidden' name='Page' value='log'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Status' value='Status'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add("</tr>")
                                    ' Reads the first record before the loop and the next one at
                                    ' the loop's end, so an empty result leaves only the header
                                    ' row.
                                    Dim bEOF As Boolean = Not sqlDR.Read
                                    While Not bEOF
                                        Dim SampleDate As DateTime = DateNotNull(sqlDR, "SampleDate", Now)
                                        ' CStr on a null Device or Status throws, which sends
                                        ' control to the Catch and empties the whole result.
                                        Dim sDevice As String = CStr(sqlDR("Device"))
                                        Dim sStatus As String = CStr(sqlDR("Status"))
                                        Dim iDeviceRef As Integer = hs.DeviceExists(sDevice)
                                        ' The comparison ignores case, so any status containing
                                        ' "on" counts as on. For example, "Turned On" gives True
                                        ' and "OFF" gives False.
                                        Dim bNewStatus As Boolean = InStr(1, sStatus, "ON", CompareMethod.Text) > 0
                                        ' In VB, And binds tighter than Or, so this reads as (new
                                        ' device and not device sort) or (new ON state and device
                                        ' sort). Device-sorted pages shade runs of the same ON
                                        ' state; other sorts shade runs of the same device.
                                        ' bStatus starts False, so under the device sort the rows
                                        ' before the first ON row keep sColor(0).
                                        If sDevice <> sLastDevice And sSort <> "Device,ID" Or bNewStatus <> bStatus And sSort = "Device,ID" Then
                                            i = (i + 1) Mod 2
                                            sLastDevice = sDevice
                                            bStatus = bNewStatus
                                            sColorPointer = sColor(i)
                                        End If

                                        ' A result of -1 or below means no device matched the
                                        ' code. The row then gets a non-breaking space, so its
                                        ' Location cell is not empty.
                                        If iDeviceRef > -1 Then
                                            Dim enumDeviceRef As Object = hs.GetDevice(iDeviceRef)
                                            ' The name is built in one of three ways: the name
                                            ' alone when rtbParentIsStandAlone, oHS's location and
                                            ' name calls under HS3, or late-bound Location and
                                            ' name properties otherwise.
                                            If rtbParentIsStandAlone Then
                                                sDonor = enumDeviceRef.name
                                            Else
                                                If HS3 Then
                                                    sDonor = oHS.Device_Location(enumDeviceRef) & " " & oHS.Device_Name(enumDeviceRef)
                                                Else
                                                    sDonor = enumDeviceRef.Location & " " & enumDeviceRef.name
                                                End If
                                            End If
                                            'we no longer need the device pointer so clear it
                                            enumDeviceRef = Nothing
                                        Else
                                            sDonor = "&nbsp;"
                                        End If

                                        'write out the log entry
                                        .Add("<tr>")
                                        ' The date is written with CStr, so its text follows the
                                        ' current culture's date format.
                                        .Add(FormatCell(CStr(SampleDate), sColorPointer, "1", "Center"))
                                        'check to see if sDevice is controlled by RainCloud
                                        'if so, add DC and Device name
                                        Dim sDisplayDC As String
                                        ' Codes found in Rain8DeviceDictionary go through
                                        ' TouchASP.DisplayDC. sDevice is only extended after the
                                        ' lookup and shading steps, so those always use the raw
                                        ' code.
                                        If Rain8DeviceDictionary.ContainsKey(sDevice) Then
                                            sDisplayDC = TouchASP.DisplayDC(sDevice)
                                        Else
                                            sDisplayDC = sDevice
                                        End If
                                        ' The display text is shown beside the code only when it
                                        ' differs. For example, code A5 with display text X shows
                                        ' "A5 : X".
                                        If sDisplayDC <> sDevice Then sDevice &= " : " & sDisplayDC
                                        .Add(FormatCell(sDevice, sColorPointer, "1", "Center"))
                                        .Add(FormatCell(sDonor, sColorPointer, "1", "Left"))
                                        .Add(FormatCell(sStatus, sColorPointer, "1", "Center"))
                                        .Add("</tr>")
                                        bEOF = Not sqlDR.Read
                                    End While
                                    ' Result is taken from the builder inside the Using block,
                                    ' before the FastString is disposed.
                                    Result = .Value
                                End With
                            End Using
                        End Using
                    End Using
                End Using
            ElseIf UseSQL Then
                'open connection
                Using sqlCN As New SqlConnection
                    'read all records
                    Using sqlCMD As New SqlCommand(sSQL, sqlCN)
                        ' Same flow as the SQLite branch, with SQL Server types and no extra
                        ' connection settings.
                        sqlCN.ConnectionString = DBProvider & gTemperatureDatabase
                        sqlCN.Open()
                        Using sqlDR As SqlDataReader = sqlCMD.ExecuteReader()

                            'write the table
                            Using oHTML As New FastString
                                With oHTML
                                    .Add("<tr>")
                                    .Add(FormatCell(sCell:="<input type='submit' name='Time' value='Time'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Valve' value='Valve'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add(FormatCell(sCell:="<b>Location</b><input type='hidden' name='Page' value='log'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Status' value='Status'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add("</tr>")
                                    Dim bEOF As Boolean = Not sqlDR.Read
                                    While Not bEOF
                                        Dim SampleDate As DateTime = DateNotNull(sqlDR, "SampleDate", Now)
                                        Dim sDevice As String = CStr(sqlDR("Device"))
                                        Dim sStatus As String = CStr(sqlDR("Status"))
                                        Dim iDeviceRef As Integer = hs.DeviceExists(sDevice)
                                        Dim bNewStatus As Boolean = InStr(1, sStatus, "ON", CompareMethod.Text) > 0
                                        ' Same shading rule as the SQLite branch: device changes
                                        ' group rows unless sorted by device, where ON state
                                        ' changes do.
                                        If sDevice <> sLastDevice And sSort <> "Device,ID" Or bNewStatus <> bStatus And sSort = "Device,ID" Then
                                            i = (i + 1) Mod 2
                                            sLastDevice = sDevice
                                            bStatus = bNewStatus
                                            sColorPointer = sColor(i)
                                        End If

                                        If iDeviceRef > -1 Then
                                            Dim enumDeviceRef As Object = hs.GetDevice(iDeviceRef)
                                            If rtbParentIsStandAlone Then
                                                sDonor = enumDeviceRef.name
                                            Else
                                                If HS3 Then
                                                    sDonor = oHS.Device_Location(enumDeviceRef) & " " & oHS.Device_Name(enumDeviceRef)
                                                Else
                                                    sDonor = enumDeviceRef.Location & " " & enumDeviceRef.name
                                                End If
                                            End If
                                            'we no longer need the device pointer so clear it
                                            enumDeviceRef = Nothing
                                        Else
                                            sDonor = "&nbsp;"
                                        End If

                                        'write out the log entry
                                        .Add("<tr>")
                                        ' The SampleDate cell uses CStr, matching the other
                                        ' branches.
                                        .Add(FormatCell(CStr(SampleDate), sColorPointer, "1", "Center"))

                                        'check to see if sDevice is controlled by RainCloud
                                        'if so, add DC and Device name
                                        Dim sDisplayDC As String
                                        If Rain8DeviceDictionary.ContainsKey(sDevice) Then
                                            sDisplayDC = TouchASP.DisplayDC(sDevice)
                                        Else
                                            sDisplayDC = sDevice
                                        End If
                                        If sDisplayDC <> sDevice Then sDevice &= " : " & sDisplayDC
                                        .Add(FormatCell(sDevice, sColorPointer, "1", "Center"))
                                        .Add(FormatCell(sDonor, sColorPointer, "1", "Left"))
                                        .Add(FormatCell(sStatus, sColorPointer, "1", "Center"))
                                        .Add("</tr>")
                                        bEOF = Not sqlDR.Read
                                    End While
                                    Result = .Value
                                End With
                            End Using
                        End Using
                    End Using
                End Using
            ElseIf UseMySQL Then
                ' Same flow as the SQLite branch, with MySQL types and a plain connection string.
                Using sqlCN As New MySqlConnection
                    'read all records
                    Using sqlCMD As New MySqlCommand(sSQL, sqlCN)
                        sqlCN.ConnectionString = DBProvider & gTemperatureDatabase
                        sqlCN.Open()
                        Using sqlDR As MySqlDataReader = sqlCMD.ExecuteReader()

                            'write the table
                            Using oHTML As New FastString
                                With oHTML
                                    .Add("<tr>")
                                    .Add(FormatCell(sCell:="<input type='submit' name='Time' value='Time'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Valve' value='Valve'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add(FormatCell(sCell:="<b>Location</b><input type='hidden' name='Page' value='log'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Status' value='Status'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add("</tr>")
                                    Dim bEOF As Boolean = Not sqlDR.Read
                                    While Not bEOF
                                        Dim SampleDate As DateTime = DateNotNull(sqlDR, "SampleDate", Now)
                                        Dim sDevice As String = CStr(sqlDR("Device"))
                                        Dim sStatus As String = CStr(sqlDR("Status"))
                                        Dim iDeviceRef As Integer = hs.DeviceExists(sDevice)
                                        Dim bNewStatus As Boolean = InStr(1, sStatus, "ON", CompareMethod.Text) > 0
                                        ' Same shading rule as the other branches, so rows in the
                                        ' same group share a shade no matter which database is
                                        ' used.
                                        If sDevice <> sLastDevice And sSort <> "Device,ID" Or bNewStatus <> bStatus And sSort = "Device,ID" Then
                                            i = (i + 1) Mod 2
                                            sLastDevice = sDevice
                                            bStatus = bNewStatus
                                            sColorPointer = sColor(i)
                                        End If

                                        If iDeviceRef > -1 Then
                                            Dim enumDeviceRef As Object = hs.GetDevice(iDeviceRef)
                                            If rtbParentIsStandAlone Then
                                                sDonor = enumDeviceRef.name
                                            Else
                                                If HS3 Then
                                                    sDonor = oHS.Device_Location(enumDeviceRef) & " " & oHS.Device_Name(enumDeviceRef)
                                                Else
                                                    sDonor = enumDeviceRef.Location & " " & enumDeviceRef.name
                                                End If
                                            End If
                                            'we no longer need the device pointer so clear it
                                            enumDeviceRef = Nothing
                                        Else
                                            sDonor = "&nbsp;"
                                        End If

                                        'write out the log entry
                                        .Add("<tr>")
                                        .Add(FormatCell(CStr(SampleDate), sColorPointer, "1", "Center"))

                                        'check to see if sDevice is controlled by RainCloud
                                        'if so, add DC and Device name
                                        Dim sDisplayDC As String
                                        If Rain8DeviceDictionary.ContainsKey(sDevice) Then
                                            sDisplayDC = TouchASP.DisplayDC(sDevice)
                                        Else
                                            sDisplayDC = sDevice
                                        End If
                                        If sDisplayDC <> sDevice Then sDevice &= " : " & sDisplayDC
                                        .Add(FormatCell(sDevice, sColorPointer, "1", "Center"))
                                        .Add(FormatCell(sDonor, sColorPointer, "1", "Left"))
                                        .Add(FormatCell(sStatus, sColorPointer, "1", "Center"))
                                        .Add("</tr>")
                                        bEOF = Not sqlDR.Read
                                    End While
                                    Result = .Value
                                End With
                            End Using
                        End Using
                    End Using
                End Using
            Else
                ' Reached when none of the three flags is set. OleDb is the default provider.
                Using sqlCN As New OleDb.OleDbConnection
                    'read all records
                    Using sqlCMD As New OleDb.OleDbCommand(sSQL, sqlCN)
                        sqlCN.ConnectionString = DBProvider & gTemperatureDatabase
                        sqlCN.Open()
                        Using sqlDR As OleDb.OleDbDataReader = sqlCMD.ExecuteReader()

                            'write the table
                            Using oHTML As New FastString
                                With oHTML
                                    .Add("<tr>")
                                    .Add(FormatCell(sCell:="<input type='submit' name='Time' value='Time'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Valve' value='Valve'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add(FormatCell(sCell:="<b>Location</b><input type='hidden' name='Page' value='log'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Left"))
                                    .Add(FormatCell(sCell:="<input type='submit' name='Status' value='Status'>", sColor:=TABLEHEADER, sSpan:="1", sAlign:="Center"))
                                    .Add("</tr>")
                                    Dim bEOF As Boolean = Not sqlDR.Read
                                    While Not bEOF
                                        Dim SampleDate As DateTime = DateNotNull(sqlDR, "SampleDate", Now)
                                        Dim sDevice As String = CStr(sqlDR("Device"))
                                        Dim sStatus As String = CStr(sqlDR("Status"))
                                        Dim iDeviceRef As Integer = hs.DeviceExists(sDevice)
                                        Dim bNewStatus As Boolean = InStr(1, sStatus, "ON", CompareMethod.Text) > 0
                                        ' Same shading rule as the other branches, with And taking
                                        ' precedence over Or.
                                        If sDevice <> sLastDevice And sSort <> "Device,ID" Or bNewStatus <> bStatus And sSort = "Device,ID" Then
                                            i = (i + 1) Mod 2
                                            sLastDevice = sDevice
                                            bStatus = bNewStatus
                                            sColorPointer = sColor(i)
                                        End If

                                        If iDeviceRef > -1 Then
                                            Dim enumDeviceRef As Object = hs.GetDevice(iDeviceRef)
                                            If rtbParentIsStandAlone Then
                                                sDonor = enumDeviceRef.name
                                            Else
                                                If HS3 Then
                                                    sDonor = oHS.Device_Location(enumDeviceRef) & " " & oHS.Device_Name(enumDeviceRef)
                                                Else
                                                    sDonor = enumDeviceRef.Location & " " & enumDeviceRef.name
                                                End If
                                            End If
                                            'we no longer need the device pointer so clear it
                                            enumDeviceRef = Nothing
                                        Else
                                            sDonor = "&nbsp;"
                                        End If

                                        'write out the log entry
                                        .Add("<tr>")
                                        .Add(FormatCell(CStr(SampleDate), sColorPointer, "1", "Center"))

                                        'check to see if sDevice is controlled by RainCloud
                                        'if so, add DC and Device name
                                        Dim sDisplayDC As String
                                        If Rain8DeviceDictionary.ContainsKey(sDevice) Then
                                            sDisplayDC = TouchASP.DisplayDC(sDevice)
                                        Else
                                            sDisplayDC = sDevice
                                        End If
                                        ' The code-plus-display form is only used for the cell
                                        ' text.
                                        If sDisplayDC <> sDevice Then sDevice &= " : " & sDisplayDC
                                        .Add(FormatCell(sDevice, sColorPointer, "1", "Center"))
                                        .Add(FormatCell(sDonor, sColorPointer, "1", "Left"))
                                        .Add(FormatCell(sStatus, sColorPointer, "1", "Center"))
                                        .Add("</tr>")
                                        bEOF = Not sqlDR.Read
                                    End While
                                    Result = .Value
                                End With
                            End Using
                        End Using
                    End Using
                End Using
            End If
            ' Assigning to the function name returns Result once the Try completes.
            LogFile = Result
        Catch ex As Exception
            ' Logs the SQL text with the error message, so a failing ORDER BY or date clause can
            ' be seen in the log. The caller gets an empty string.
            Common.hsWritelogEx("dalraTo", "LogFile SQL=" & sSQL, ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removes every tblDevice row whose DC equals sDC, matched exactly as a string.
    ''' </summary>
    Public Sub DeleteDeviceFromDB(ByVal sDC As String)
        Try
            ' Embedded double quotes are doubled and the value is wrapped in double quotes. For
            ' example, A"1 becomes "A""1" in the statement.
            ExecuteCommand("DELETE FROM tblDevice WHERE DC=" & Chr(34) & Replace(sDC, Chr(34), Chr(34) & Chr(34)) & Chr(34))
        Catch ex As Exception
            ' Failures are logged and swallowed, so the caller gets no sign that nothing was
            ' deleted.
            Common.hsWritelogEx("dalraTo", "DeleteDeviceFromDB", ex.Message)
        End Try
    End Sub

End Module
