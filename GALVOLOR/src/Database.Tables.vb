' Builds and extends the database schema for the device, state, sensor, sprinkler and water tables
' on one of four back ends. ExecuteCommand and ExecuteScalar open a new connection for each call
' and pick SQLite, MySQL, SQL Server or OleDb (Access) from the GlobalData.UseSQLite, UseMySQL and
' UseSQL flags, checked in that order. The Create routines test TableExists, assemble CREATE TABLE
' text in a FastString from SQL fragments indexed by GlobalData.gSQL, and, for existing tables
' other than tblDevice, add missing columns one ALTER TABLE at a time after a ColumnExists check.
' Each table or column they create is recorded in SchemaList as "table" or "table~column". The
' sprinkler and water routines return early unless GlobalData.Rain8DeviceDictionary, and for water
' RTData zone codes, are already filled.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Module Database

    ' common commands
    Private Function ExecuteCommand(sCommand As String) As Int32
        ' Returns the ExecuteNonQuery result, normally the number of rows affected. Any exception,
        ' from opening the connection or from the SQL itself, is logged together with the command
        ' text and turned into 0, so a 0 result covers both "nothing affected" and "failed".
        Try
            If GlobalData.UseSQLite Then
                Using SQLConnection As New Mono.Data.Sqlite.SqliteConnection()
                    ' SQLite alone gets version, pooling (up to 100) and full synchronous writes
                    ' appended to DBProvider plus the database path; the other back ends use just
                    ' DBProvider & gTemperatureDatabase. Pooling matters because every call opens
                    ' its own connection.
                    SQLConnection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"

                    SQLConnection.Open()
                    Using SQLcmd As New Mono.Data.Sqlite.SqliteCommand(sCommand, SQLConnection)
                        Dim iResult As Int32
                        iResult = SQLcmd.ExecuteNonQuery()
                        ' Returning from inside the Using blocks still disposes the command and
                        ' the connection.
                        Return iResult
                    End Using
                End Using
            ElseIf GlobalData.UseMySQL Then
                Using SQLConnection As New MySql.Data.MySqlClient.MySqlConnection()
                    SQLConnection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase

                    SQLConnection.Open()
                    Using SQLcmd As New MySql.Data.MySqlClient.MySqlCommand(sCommand, SQLConnection)
                        Dim iResult As Int32
                        iResult = SQLcmd.ExecuteNonQuery()
                        Return iResult
                    End Using
                End Using
            ElseIf GlobalData.UseSQL Then
                Using SQLNETConnection As New SqlConnection
                    SQLNETConnection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase

                    SQLNETConnection.Open()

                    Using SQLNETcmd = New SqlCommand(sCommand, SQLNETConnection)
                        Dim iResult As Int32
                        iResult = SQLNETcmd.ExecuteNonQuery()
                        Return iResult
                    End Using
                End Using
            Else
                ' handle MS Access
                Dim iResult As Int32
                ' Write the insert function
                Using MYOLEDBConn As New OleDbConnection()
                    MYOLEDBConn.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase ' not connnection string
                    MYOLEDBConn.Open()

                    Using MYOLECMD As New OleDbCommand(sCommand, MYOLEDBConn)
                        iResult = MYOLECMD.ExecuteNonQuery()
                        ' The command and connection are closed explicitly before returning; the
                        ' enclosing Using blocks dispose them again on exit.
                        MYOLECMD.Dispose()

                        MYOLEDBConn.Close()
                        MYOLEDBConn.Dispose()

                        Return iResult
                    End Using
                End Using
            End If

        Catch exSQL As Exception
            ' The failing SQL text goes into the log so the statement can be inspected.
            hsWritelogNoBlinkEx("dalraTo", "ExecuteCommand " & sCommand, exSQL.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. By ADO.NET convention this is Nothing when there
    ''' are no rows and DBNull when the value is NULL. Any exception is logged and also yields
    ''' Nothing, so callers must handle Nothing in either case.
    ''' </summary>
    Private Function ExecuteScalar(sCommand As String) As Object
        Try
            If GlobalData.UseSQLite Then
                Using SQLConnection As New Mono.Data.Sqlite.SqliteConnection()
                    SQLConnection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"

                    SQLConnection.Open()
                    Using SQLcmd As New Mono.Data.Sqlite.SqliteCommand(sCommand, SQLConnection)
                        Dim oResult As Object
                        oResult = SQLcmd.ExecuteScalar()
                        Return oResult
                    End Using
                End Using
            ElseIf GlobalData.UseMySQL Then
                Using SQLConnection As New MySql.Data.MySqlClient.MySqlConnection()
                    SQLConnection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase

                    SQLConnection.Open()
                    Using SQLcmd As New MySql.Data.MySqlClient.MySqlCommand(sCommand, SQLConnection)
                        Dim oResult As Object
                        oResult = SQLcmd.ExecuteScalar()
                        Return oResult
                    End Using
                End Using
            ElseIf GlobalData.UseSQL Then
                Using SQLNETConnection As New SqlConnection()
                    SQLNETConnection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase

                    SQLNETConnection.Open()
                    Using SQLNETCmd As New SqlCommand(sCommand, SQLNETConnection)
                        Dim oResult As Object
                        oResult = SQLNETCmd.ExecuteScalar()
                        Return oResult
                    End Using
                End Using
            Else
                ' handle MS Access
                Using MYOLEDBConn As New OleDbConnection()
                    MYOLEDBConn.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase ' not connnection string
                    MYOLEDBConn.Open()

                    Using MYOLECMD As New OleDbCommand(sCommand, MYOLEDBConn)
                        Dim oResult As Object
                        oResult = MYOLECMD.ExecuteScalar()
                        Return oResult
                    End Using
                End Using
            End If

        Catch exSQL As Exception
            hsWritelogNoBlinkEx("dalraTo", "ExecuteScalar " & sCommand, exSQL.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates tblDevice only when it is missing; an existing tblDevice is left as it is, with no
    ''' column checks. Any exception is logged and swallowed.
    ''' </summary>
    Private Sub CreateDeviceTable()
        Dim DBCommand As String
        Try

            ' Verify the device table exists 

            Dim sFieldName() As String
            ' iFieldType pairs with sFieldName by position, so both lists must have the same
            ' length or the loop's index goes out of range and the error is only logged.
            Dim iFieldType() As Int16
            Dim i As Int32

            ' first array is text
            ' be carefull when chooding variable names, no id, or other SQL generic names
            ' second array is the type, text, longstring, or date
            ' 0 = text, 1 = long string, 2 = date, 3 = integer
            Dim sSQL As String

            ' Seven names matching the seven type codes below: DC, Location and Name are text;
            ' Status and Value are integer; LastChange is a date; String is a long string.
            sSQL = "DC,Location,Name,Status,Value,LastChange,String"
            sFieldName = Split(sSQL, ",")

            iFieldType = {0, 0, 0, 3, 3, 2, 1}

            ' Now check consistency

            If Not TableExists("tblDevice") Then
                ' create the table
                Using SQLFields2 As FastString = New FastString
                    With SQLFields2

                        .Add("CREATE TABLE ")
                        .Add("tblDevice")
                        .Add(" (")
                        ' The ID column definition for the active back end comes first, so every
                        ' following column can be prefixed with a comma and the list never ends in
                        ' one.
                        .Add(arrID(GlobalData.gSQL))

                        ' The table name is registered first, then each column as
                        ' "tblDevice~<name>".
                        SchemaList.Add("tblDevice")

                        ' Empty names are skipped. A type code outside 0-3 adds the column name
                        ' with no type text.
                        For i = 0 To sFieldName.Length - 1
                            If sFieldName(i) <> "" Then
                                .Add(",")
                                .Add(arrLEFT(GlobalData.gSQL))
                                .Add(sFieldName(i))
                                .Add(arrRIGHT(GlobalData.gSQL))

                                If iFieldType(i) = 2 Then
                                    .Add(arrDATE(GlobalData.gSQL))
                                    .Add(" NULL ")
                                ElseIf iFieldType(i) = 0 Then
                                    .Add(" VARCHAR (255) NULL ")
                                ElseIf iFieldType(i) = 1 Then
                                    .Add(arrLONGSTR(GlobalData.gSQL))
                                ElseIf iFieldType(i) = 3 Then
                                    .Add(arrINT(GlobalData.gSQL))
                                End If

                                SchemaList.Add("tblDevice~" & sFieldName(i))
                            End If
                        Next
                        .Add(")")
                        ' The text is captured before the FastString is disposed, because the
                        ' command runs only after the Using block ends.
                        DBCommand = .Value
                        .Dispose()
                    End With
                End Using
                ' The result looks like "CREATE TABLE tblDevice (<ID definition>,<left>DC<right>
                ' VARCHAR (255) NULL ,...)", with <left> and <right> being the arrLEFT and
                ' arrRIGHT fragments for the back end.
                ExecuteCommand(DBCommand)

                ' ID is registered only after the CREATE has been issued, whether or not it
                ' succeeded.
                SchemaList.Add("tblDevice~ID")

                ' Only SQL Server and Access, meaning neither the MySQL nor the SQLite flag is
                ' set, get a separate statement adding a nonclustered primary key on ID named
                ' PK_tblDevice. The other two back ends get no key statement here.
                If (Not GlobalData.UseMySQL) And (Not GlobalData.UseSQLite) Then
                    Using SQLFields3 As FastString = New FastString
                        With SQLFields3
                            .Add("ALTER TABLE ")
                            .Add("tblDevice")
                            .Add(" ADD CONSTRAINT ")
                            .Add(arrLEFT(GlobalData.gSQL))
                            .Add("PK_")
                            .Add("tblDevice")
                            .Add(arrRIGHT(GlobalData.gSQL))
                            .Add(" PRIMARY KEY NONCLUSTERED (ID)")

                            DBCommand = .Value
                            .Dispose()
                        End With
                    End Using

                    ExecuteCommand(DBCommand)
                End If
            End If
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "CreateDeviceTable", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates tblState with all 26 columns when it is missing; otherwise adds each listed column
    ''' that ColumnExists does not find. Columns are never removed or retyped.
    ''' </summary>
    Private Sub CreateStateTable()
        Dim s As String
        Try
            ' Verify the device table exists 

            Dim sFieldName() As String
            ' Types pair with the names by position, 26 of each. For example, index 2 AutoTime is
            ' 2 (date), index 12 FlowMax is 1 (boolean), and index 24 AreaTimePassed is 0 (text).
            Dim iFieldType() As Int16
            Dim i As Int32

            ' first array is text
            s = ""
            ' be carefull when chooding variable names, no id, or other SQL generic names

            sFieldName = Split("DC,WateredToday,AutoTime,ManualEnable,AutoDisable,MaxCycles,RunTime,RoundRobin,Syring,Carryover,SampleDate,Water,FlowMax,WaterMeter,Fert,FertHour,MinDaysRoundRobin,WaterMeterHour,AutoWateredToday,AutoRunTime,MoistureIncrement,CarryoverTimeSlot,AreaRoundRobinTime,AreaInterZoneTime,AreaTimePassed,DelayedETState", ",")

            ' second array is the type, text, boolean, date, or integer
            ' 0 = text, 1 = boolean, 2 = date, 3 = integer
            iFieldType = {0, 1, 2, 1, 1, 3, 3, 3, 3, 1, 2, 3 _
            , 1, 3, 3, 3, 1, 3, 1, 3, 3, 3, 2, 2, 0 _
            , 3}

            ' Now check consistency

            If Not TableExists("tblState") Then
                ' create the table
                Using SQLFields2 As FastString = New FastString
                    With SQLFields2
                        .Add("CREATE TABLE ")
                        .Add("tblState")
                        ' The table name is added to SchemaList before any of its columns.
                        SchemaList.Add("tblState")
                        .Add(" (")
                        .Add(arrID(GlobalData.gSQL))
                        For i = 0 To sFieldName.Length - 1
                            If sFieldName(i) <> "" Then
                                .Add(",")
                                .Add(arrLEFT(GlobalData.gSQL))
                                .Add(sFieldName(i))
                                .Add(arrRIGHT(GlobalData.gSQL))

                                ' At creation, date columns are NOT NULL. Text columns here are
                                ' only VARCHAR(4), unlike the 255 used in tblDevice.
                                If iFieldType(i) = 2 Then
                                    .Add(arrDATE(GlobalData.gSQL))
                                    .Add(" NOT NULL ")
                                ElseIf iFieldType(i) = 0 Then
                                    .Add(" VARCHAR(4) NULL")
                                ElseIf iFieldType(i) = 1 Then
                                    .Add(arrBOOL(GlobalData.gSQL))
                                ElseIf iFieldType(i) = 3 Then
                                    .Add(arrINT(GlobalData.gSQL))
                                End If

                                SchemaList.Add("tblState~" & sFieldName(i))
                            End If
                        Next
                        .Add(")")
                        ' The statement runs inside the With block while the FastString still
                        ' holds the text.
                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using
            Else
                ' The table exists
                For i = 0 To sFieldName.Length - 1
                    If sFieldName(i) <> "" Then
                        ' One existence check and one ALTER per missing column, so extending the
                        ' name and type lists upgrades existing databases the next time this runs.
                        If Not ColumnExists("tblState", sFieldName(i)) Then
                            ' Date columns added to an existing table are nullable, unlike at
                            ' creation, so rows already in the table need no value for the new
                            ' column.
                            If iFieldType(i) = 2 Then
                                s = arrDATE(GlobalData.gSQL)
                                s += " NULL "
                            ElseIf iFieldType(i) = 0 Then
                                s = " VARCHAR(4) NULL"
                            ElseIf iFieldType(i) = 1 Then
                                s = arrBOOL(GlobalData.gSQL)
                            ElseIf iFieldType(i) = 3 Then
                                s = arrINT(GlobalData.gSQL)
                            End If

                            ' For a missing FlowMax, for example, this issues "ALTER TABLE
                            ' tblState ADD <left>FlowMax<right>" followed by the boolean fragment.
                            ExecuteCommand("ALTER TABLE tblState ADD " & arrLEFT(GlobalData.gSQL) & sFieldName(i) & arrRIGHT(GlobalData.gSQL) & s)

                            SchemaList.Add("tblState~" & sFieldName(i))
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "CreateStateTable", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the Sensors table from arrDatabaseField when it is missing, then always runs the
    ''' column check over every entry. Columns just created are found and skipped; an older table
    ''' gets its missing columns.
    ''' </summary>
    Private Sub CreateTemperatureTable()

        Try
            ' Verify the temperature table exists 
            ' Only temperature needs to be a field and not an entry in the sprinkler field list
            ' because it is always populated a blank

            ' This is different courtsey of two different projects from two different 
            ' developers.

            ' Everything should be fixed by now but remember the history in this block of 
            ' code

            If Not TableExists("Sensors") Then ' this code has been a trouble spot
                ' create the table
                Using SQLFields2 As FastString = New FastString
                    With SQLFields2
                        .Add("CREATE TABLE ")
                        .Add("Sensors")
                        .Add(" (")
                        .Add(arrID(GlobalData.gSQL))
                        .Add(",")
                        .Add(arrLEFT(GlobalData.gSQL))
                        .Add("SampleDate")
                        .Add(arrRIGHT(GlobalData.gSQL))
                        .Add(arrDATE(GlobalData.gSQL))
                        .Add(" NOT NULL ")
                        .Add(",")
                        ' Entry 0 is written without the arrLEFT/arrRIGHT wrapping and is always
                        ' VARCHAR (255). The later entries are wrapped and typed by name.
                        .Add(arrDatabaseField(0)) ' This MySQL db does not love the Value field
                        .Add(" VARCHAR (255) NULL")

                        ' Error checking
                        SchemaList.Add("Sensors")
                        ' ID and SampleDate are fixed columns registered alongside entry 0;
                        ' SampleDate is a NOT NULL date.
                        SchemaList.Add("Sensors~ID")
                        SchemaList.Add("Sensors~SampleDate")
                        SchemaList.Add("Sensors~" & arrDatabaseField(0))

                        ' The loop starts at 1 because entry 0 was added above. Empty entries are
                        ' skipped.
                        For i As Int32 = 1 To arrDatabaseField.Length - 1
                            If arrDatabaseField(i) <> "" Then
                                .Add(",")
                                .Add(arrLEFT(GlobalData.gSQL))
                                .Add(arrDatabaseField(i))
                                .Add(arrRIGHT(GlobalData.gSQL))
                                ' The name match ignores case: "Forecast" or "SOURCE" becomes
                                ' VARCHAR (255), and any other name gets the integer fragment.
                                If arrDatabaseField(i) <> "" AndAlso (arrDatabaseField(i).ToLower = "source" Or arrDatabaseField(i).ToLower = "forecast") Then
                                    .Add(" VARCHAR (255) NULL")
                                Else
                                    .Add(arrINT(GlobalData.gSQL))
                                End If

                                SchemaList.Add("Sensors~" & arrDatabaseField(i))
                            End If
                        Next
                        .Add(")")
                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using
            End If

            ' Starts at 0, so entry 0 is checked too. Whenever it is added here, it is typed by
            ' the same source/forecast rule as the rest, not as VARCHAR.
            For i As Int32 = 0 To arrDatabaseField.Length - 1
                If arrDatabaseField(i) <> "" Then
                    If Not ColumnExists("Sensors", arrDatabaseField(i)) Then
                        If arrDatabaseField(i).ToLower = "source" Or arrDatabaseField(i).ToLower = "forecast" Then
                            ExecuteCommand("ALTER TABLE Sensors ADD " & arrLEFT(GlobalData.gSQL) & arrDatabaseField(i) & arrRIGHT(GlobalData.gSQL) & " VARCHAR(255) NULL")
                        Else
                            ExecuteCommand("ALTER TABLE Sensors ADD " & arrLEFT(GlobalData.gSQL) & arrDatabaseField(i) & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))
                        End If
                        SchemaList.Add("Sensors~" & arrDatabaseField(i))
                    End If
                End If
            Next

        Catch ex As Exception
            ' The log names the database as well as the routine.
            hsWritelogNoBlinkEx("dalraTo", "CreateTemperatureTable " & GlobalData.gTemperatureDatabase, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one integer column per zone to Sensors when missing, numbered from 1. For example,
    ''' rtiZoneUbound = 7 gives ZoneMoistureSensor1 to ZoneMoistureSensor8.
    ''' </summary>
    Public Sub AddZoneMoistureSensors()
        Dim sField As String = ""
        Try
            For iZone As Int16 = 0 To RTData.rtiZoneUbound
                ' + binds tighter than &, so iZone + 1 is computed first; iZone = 0 gives
                ' "ZoneMoistureSensor1", not "ZoneMoistureSensor01".
                sField = "ZoneMoistureSensor" & iZone + 1
                If Not ColumnExists("Sensors", sField) Then
                    ExecuteCommand("ALTER TABLE Sensors ADD " & arrLEFT(GlobalData.gSQL) & sField & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))
                    SchemaList.Add("Sensors~" & sField)
                End If
            Next
        Catch ex As Exception
            ' sField holds the last column name attempted, which tells which zone the failure
            ' happened at.
            hsWritelogNoBlinkEx("dalraTo", "AddZoneMoistureSensors " & sField, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure tblSprinklers exists (stopping if MakeSprinklerTable returns False), calls
    ''' CreateMaxIDQuery, then for each Rain8 device calls NewDiscreteTable with "d" plus the
    ''' encoded code. Devices that also appear in rtoValveDictionary get one integer column per
    ''' SprinklerFields entry.
    ''' </summary>
    Public Sub CreateSprinklerTable()
        Try
            ' since this is large, do it after everything else installs,
            ' then look for new devices

            Dim sSprinklerFields As String ' list of added fields

            Dim i As Int32
            Dim sField As String
            ' Verify the device table exists 

            ' be carefull when chooding variable names, no id, or other SQL generic names

            ' first array is text

            If Not TableExists("tblSprinklers") Then
                If RTData.rtbDebugLog Then   ' log when table needs to be created
                    hsWritelog("dalraTo Debug", "Sprinkler Table tblSprinklers does not exist in database " & GlobalData.gTemperatureDatabase)
                End If
                ' If creation fails, CreateMaxIDQuery and the column work are skipped.
                If Not MakeSprinklerTable() Then Exit Sub
            Else
                If RTData.rtbDebugLog Then   ' log when table exists
                    hsWritelog("dalraTo Debug", "Sprinkler Table tblSprinklers exists in database " & GlobalData.gTemperatureDatabase)
                End If
            End If

            ' Now add any missing fields to the tblSprinklers table
            CreateMaxIDQuery()
            ' These exits come after CreateMaxIDQuery, so it runs even when no devices are known
            ' yet.
            If GlobalData.Rain8DeviceDictionary Is Nothing Then Exit Sub  ' no devices no table yet

            If GlobalData.Rain8DeviceDictionary.Count = 0 Then Exit Sub 'no devices found yet

            ' add new fields to the sprinkler table

            Using FS As FastString = New FastString
                With FS

                    For Each kvp As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8DeviceDictionary

                        Dim sDeviceCode As String
                        ' Device can be in two forms Dxx or dcc
                        sDeviceCode = kvp.Value.DC

                        ' set command so that we know what table we
                        ' are working with

                        Dim sSprinklerTable As String = "d" & EncodeDevice(sDeviceCode)

                        ' because of name length we hvae to do shortend table names 
                        ' the old d&device thing for both fields and table names
                        NewDiscreteTable(sSprinklerTable)

                        ' use the commondeviceList so we have the same fields in every
                        ' sprinkler table

                        If RTData.rtoValveDictionary.ContainsKey(sDeviceCode) Then

                            For i = 0 To GlobalData.SprinklerFields.Length - 1
                                ' The encoded code plus the field name is padded with 15
                                ' underscores, cut to 16 characters and wrapped as "a...I", so
                                ' every name is 18 characters long. If EncodeDevice gave "X1" and
                                ' the field were "Run", the name would be "aX1Run___________I".
                                ' Pairs longer than 16 characters are truncated, so two fields
                                ' sharing their first 16 characters map to one column, and the
                                ' second is skipped as already existing.
                                sField = "a" & (EncodeDevice(sDeviceCode) & GlobalData.SprinklerFields(i) & "_______________").Substring(0, 16) & "I"
                                If Not ColumnExists("tblSprinklers", sField) Then
                                    ' FS only collects the added names for the debug log; each
                                    ' column is created by its own ALTER.
                                    FS.Add(",")
                                    FS.Add(sField)

                                    ExecuteCommand("ALTER TABLE tblSprinklers ADD " & arrLEFT(GlobalData.gSQL) & sField & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))

                                    SchemaList.Add("tblSprinklers~" & sField)
                                End If
                            Next
                        End If
                    Next
                    sSprinklerFields = .Value
                    .Dispose()
                End With
            End Using

            ' Substring(1) drops the comma that begins the collected list.
            If sSprinklerFields <> "" And RTData.rtbDebugLog Then   ' log when fields were added
                hsWritelog("dalraTo Debug", "Creating Sprinkler database fields " & sSprinklerFields.Substring(1) & " in " & GlobalData.gTemperatureDatabase & GlobalData.Slash & "tblSprinklers")
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "CreateSprinklerTable", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure tblWater exists, then adds one integer column per zone device code. The name is
    ''' "a", plus the first 16 characters of the encoded code followed by "WaterFlow" and
    ''' underscores, plus "N". With an encoded code "X1" this gives "aX1WaterFlow_____N". Zones that
    ''' share a device code share that column.
    ''' </summary>
    Public Sub CreateWaterTable()
        Dim i As Int16
        Dim sWaterFields As String
        Dim sDeviceCode As String
        Dim sField As String = ""
        Try
            ' since this is large, do it after everything else installs,
            ' then look for new devices

            ' Verify the device table exists 

            ' be carefull when chooding variable names, no id, or other SQL generic names

            ' first array is text

            If Not TableExists("tblWater") Then
                ' Stops here when MakeWaterTable reports failure.
                If Not MakeWaterTable() Then Exit Sub
            End If

            ' Now add any missing fields to the tblWater table

            If GlobalData.Rain8DeviceDictionary Is Nothing Then Exit Sub  ' no devices no table yet

            If GlobalData.Rain8DeviceDictionary.Count = 0 Then Exit Sub 'no devices found yet

            If RTData.rtsZoneDeviceCode Is Nothing Then Exit Sub
            ' Only the first zone code is checked for Nothing. Later Nothing entries compare equal
            ' to "" in the test below and are skipped.
            If RTData.rtsZoneDeviceCode(0) Is Nothing Then Exit Sub

            ' add new fields to the water table


            Using FS As FastString = New FastString
                With FS
                    For i = 0 To RTData.rtiZoneUbound
                        sDeviceCode = RTData.rtsZoneDeviceCode(i)
                        ' Empty codes are skipped, so zones without a device get no column.
                        If sDeviceCode <> "" Then

                            sField = "a" & (EncodeDevice(sDeviceCode) & "WaterFlow_______________").Substring(0, 16) & "N"

                            If Not ColumnExists("tblWater", sField) Then
                                .Add(",")
                                .Add(sField)

                                ExecuteCommand("ALTER TABLE tblWater ADD " & arrLEFT(GlobalData.gSQL) & sField & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))
                                SchemaList.Add("tblWater~" & sField)

                            End If

                        End If
                    Next
                    sWaterFields = .Value
                    .Dispose()
                End With
            End Using

            If sWaterFields <> "" And RTData.rtbDebugLog Then   ' log when fields were added
                hsWritelog("dalraTo Debug", "Creating Water database fields " & sWaterFields.Substring(1) & " in " & GlobalData.gTemperatureDatabase & GlobalData.Slash & "tblWater")
            End If

        Catch ex As Exception
            ' The log shows the zone index reached when the error occurred, under the label "j=".
            hsWritelogEx("dalraTo", "CreateWaterTable: j=" & CStr(i), ex.Message)
        End Try

    End Sub
End Module
