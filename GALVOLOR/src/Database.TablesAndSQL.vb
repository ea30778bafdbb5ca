' Creates the irrigation history tables, logs sprinkler samples and builds SQL fragments whose
' syntax follows the GlobalData.UseSQLite, UseMySQL and UseSQL flags. Every table starts with an
' ID column and a non-null SampleDate column, and the remaining columns are added one at a time
' with ALTER TABLE. Each new table and column is recorded in SchemaList as "table" or
' "table~column". CreateFertTable calls MakeFertTable before it adds device columns. Log_Sprinkler
' writes to tblSprinklers only when GlobalData.bDatabaseReady is set, so that table must already
' hold the columns it names. The forecast helpers read icon numbers out of a device string and
' return the highest one found over a range of days.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports Mono.Data.sqlite

Partial Module Database

    ''' <summary>
    ''' Makes sure tblFertigation holds one integer column per fertigation device code, taken first
    ''' from the zones and then from the eight area slots. Columns that are already there are
    ''' skipped, so the method can be run again as devices are added.
    ''' </summary>
    Public Sub CreateFertTable()
        ' Declared outside the Try so the Catch can report which zone was being handled when the
        ' error occurred.
        Dim iZone As Short
        Try

            If Not TableExists("tblFertigation") Then
                ' If the table cannot be created, nothing else is attempted, so no ALTER TABLE
                ' runs against a missing table.
                If Not MakeFertTable() Then Exit Sub
            End If

            ' With no Rain8 devices, or no zone code array, there is nothing to add a column for.
            If GlobalData.Rain8DeviceDictionary Is Nothing Then Exit Sub
            If GlobalData.Rain8DeviceDictionary.Count = 0 Then Exit Sub
            If RTData.rtsZoneDeviceCode Is Nothing Then Exit Sub
            If RTData.rtsZoneDeviceCode(0) Is Nothing Then Exit Sub
            Dim sColumns As String
            Dim zSQL As String
            Dim sDevicecode As String
            Dim sField As String
            Dim i As Integer

            Using oFastString As New FastString
                With oFastString
                    '----ZONE Data

                    For iZone = 0 To RTData.rtiZoneUbound
                        sDevicecode = RTData.rtsZoneDeviceCode(iZone)
                        If sDevicecode <> "" Then
                            ' The code is padded with "Fertigation" and underscores before it is
                            ' cut to 16 characters, so Substring never runs short. For example, a
                            ' three-character code "Q12" gives "aQ12Fertigation__I". An encoded
                            ' code of 16 characters or more loses the suffix entirely.
                            sField = "a" & (EncodeDevice(sDevicecode) & "Fertigation_______________").Substring(0, 16) & "I"
                            If Not ColumnExists("tblFertigation", sField) Then
                                ' The comma goes in before each name, so the collected list starts
                                ' with a comma; the debug log strips it with Substring(1).
                                .Add(",")
                                .Add(sField)
                                ' The column name is wrapped in the arrLEFT and arrRIGHT entries
                                ' for the current gSQL and followed by the arrINT entry as its
                                ' type.
                                ExecuteCommand("ALTER TABLE tblFertigation ADD " & arrLEFT(GlobalData.gSQL) & sField & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))
                                ' SchemaList is updated right after the ALTER, keeping it in step
                                ' with the table for later column checks.
                                SchemaList.Add("tblFertigation~" & sField)
                            End If
                        End If
                    Next iZone

                    ' The area fertigation codes use the fixed indices 0 to 7 and get the same
                    ' name rule as the zones, so a code used both by a zone and by an area gets
                    ' only one column.
                    For i = 0 To 7
                        sDevicecode = RTData.rtsAreaFertDeviceCode(i)
                        If sDevicecode <> "" Then
                            sField = "a" & (EncodeDevice(sDevicecode) & "Fertigation_______________").Substring(0, 16) & "I"
                            If Not ColumnExists("tblFertigation", sField) Then
                                .Add(",")
                                .Add(sField)
                                ExecuteCommand("ALTER TABLE tblFertigation ADD " & arrLEFT(GlobalData.gSQL) & sField & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))
                                SchemaList.Add("tblFertigation~" & sField)
                            End If
                        End If
                    Next i

                    sColumns = .Value
                    .Dispose()
                End With
            End Using

            ' The message is written only when at least one column was added and debug logging is
            ' on.
            If sColumns <> "" And RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Creating Fertigation database fields " & sColumns.Substring(1) & " in " & GlobalData.gTemperatureDatabase & GlobalData.Slash & "tblFertigation")
        Catch ex As Exception
            hsWritelogEx("dalraTo", "CreateFertTable: Zones=" & RTData.rtiZoneUbound & ", Zone=" & iZone, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates tblSprinklers with just ID and SampleDate and returns True on success. If a command
    ''' throws, the error is logged and False is returned. The table's existence is not checked
    ''' here.
    ''' </summary>
    Public Function MakeSprinklerTable() As Boolean

        Try
            Using oFastString As New FastString
                With oFastString
                    .Add("CREATE TABLE " & "tblSprinklers")
                    .Add("(")
                    .Add(arrID(GlobalData.gSQL))
                    .Add(",")
                    .Add(arrLEFT(GlobalData.gSQL))
                    .Add("SampleDate")
                    .Add(arrRIGHT(GlobalData.gSQL))
                    .Add(arrDATE(GlobalData.gSQL))
                    .Add(" NOT NULL ")
                    .Add(")")
                    ExecuteCommand(.Value)
                    SchemaList.Add("tblSprinklers")
                    SchemaList.Add("tblSprinklers~ID")
                    SchemaList.Add("tblSprinklers~SampleDate")

                    ' A named primary key on ID is added only for the back ends that are neither
                    ' MySQL nor SQLite. The builder is reset first so the CREATE text is not sent
                    ' again.
                    If Not (GlobalData.UseMySQL Or GlobalData.UseSQLite) Then 'no primary key for MySQL or SQLite
                        .Reset_Renamed()
                        .Add("ALTER TABLE " & "tblSprinklers" & " ADD CONSTRAINT " & arrLEFT(GlobalData.gSQL) & "PK_" & "tblSprinklers" & arrRIGHT(GlobalData.gSQL) & " PRIMARY KEY NONCLUSTERED (ID)")
                        ExecuteCommand(.Value)
                        .Dispose()
                    End If
                End With
            End Using

            Return True

        Catch ex As Exception
            hsWritelogEx("dalraTo", "MakeSprinklerTable", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates tblWater in the same shape as tblSprinklers: ID, a non-null SampleDate with no
    ''' default, and a primary key except under MySQL or SQLite. Returns False after logging if a
    ''' command throws.
    ''' </summary>
    Public Function MakeWaterTable() As Boolean

        Try
            Using oFastString As New FastString
                With oFastString
                    .Add("CREATE TABLE " & "tblWater")
                    .Add(" (")
                    .Add(arrID(GlobalData.gSQL))
                    .Add(",")
                    .Add(arrLEFT(GlobalData.gSQL))
                    .Add("SampleDate")
                    .Add(arrRIGHT(GlobalData.gSQL))
                    .Add(arrDATE(GlobalData.gSQL))  'No default value
                    .Add(" NOT NULL")
                    .Add(")")
                    ExecuteCommand(.Value)
                    SchemaList.Add("tblWater")
                    SchemaList.Add("tblWater~ID")
                    SchemaList.Add("tblWater~SampleDate")

                    If Not (GlobalData.UseMySQL Or GlobalData.UseSQLite) Then 'no primary key for MySQL or SQLite
                        .Reset_Renamed()
                        .Add("ALTER TABLE " & "tblWater" & " ADD CONSTRAINT " & arrLEFT(GlobalData.gSQL) & "PK_" & "tblWater" & arrRIGHT(GlobalData.gSQL) & " PRIMARY KEY NONCLUSTERED (ID)")
                        ExecuteCommand(.Value)
                        .Dispose()
                    End If
                End With
            End Using

            Return True

        Catch ex As Exception
            hsWritelogEx("dalraTo", "MakeWaterTable", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the bare tblFertigation table. CreateFertTable calls it only after TableExists
    ''' reports the table missing, and then adds the device columns itself.
    ''' </summary>
    Public Function MakeFertTable() As Boolean

        Try
            Using oFastString As New FastString
                With oFastString
                    .Add("CREATE TABLE " & "tblFertigation")
                    .Add(" (")
                    .Add(arrID(GlobalData.gSQL))
                    .Add(",")
                    .Add(arrLEFT(GlobalData.gSQL))
                    .Add("SampleDate")
                    .Add(arrRIGHT(GlobalData.gSQL))
                    .Add(arrDATE(GlobalData.gSQL)) 'No default value
                    .Add(" NOT NULL ")
                    .Add(")")
                    ExecuteCommand(.Value)
                    SchemaList.Add("tblFertigation")
                    SchemaList.Add("tblFertigation~ID")
                    SchemaList.Add("tblFertigation~SampleDate")
                    If Not (GlobalData.UseMySQL Or GlobalData.UseSQLite) Then 'no primary key for MySQL or SQLite
                        .Reset_Renamed()
                        .Add("ALTER TABLE " & "tblFertigation" & " ADD CONSTRAINT " & arrLEFT(GlobalData.gSQL) & "PK_" & "tblFertigation" & arrRIGHT(GlobalData.gSQL) & " PRIMARY KEY NONCLUSTERED (ID)")
                        ExecuteCommand(.Value)
                        .Dispose()
                    End If
                End With
            End Using

            Return True

        Catch ex As Exception
            hsWritelogEx("dalraTo", "MakeFertTable", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the Wind table with ID, SampleDate and one integer Wind column.
    ''' </summary>
    Public Sub CreateWindTable()
        'create the wind table if it doesn't exist
        Try
            ' Everything happens only when the table is absent, so an existing Wind table is never
            ' altered here, even if it lacks the Wind column.
            If Not TableExists("Wind") Then
                Using oFastString As New FastString
                    With oFastString
                        .Add("CREATE TABLE " & "Wind")
                        .Add(" (")
                        .Add(arrID(GlobalData.gSQL))
                        .Add(",")
                        .Add(arrLEFT(GlobalData.gSQL))
                        .Add("SampleDate")
                        .Add(arrRIGHT(GlobalData.gSQL))
                        .Add(arrDATE(GlobalData.gSQL))
                        .Add(" NOT NULL ")
                        .Add(")")
                        ExecuteCommand(.Value)
                        SchemaList.Add("Wind")
                        SchemaList.Add("Wind~ID")
                        SchemaList.Add("Wind~SampleDate")
                        If Not (GlobalData.UseMySQL Or GlobalData.UseSQLite) Then 'no primary key for MySQL or SQLite
                            .Reset_Renamed()
                            .Add("ALTER TABLE " & "Wind" & " ADD CONSTRAINT " & arrLEFT(GlobalData.gSQL) & "PK_" & "Wind" & arrRIGHT(GlobalData.gSQL) & " PRIMARY KEY NONCLUSTERED (ID)")
                            ExecuteCommand(.Value)
                            .Dispose()
                        End If
                    End With
                End Using
                'Add fields
                ExecuteCommand("ALTER TABLE Wind ADD " & arrLEFT(GlobalData.gSQL) & "Wind" & arrRIGHT(GlobalData.gSQL) & arrINT(GlobalData.gSQL))
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "CreateWindTable", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the Log table when it is absent, then adds nullable varchar(255) Device and Status
    ''' columns after the base ID and SampleDate columns.
    ''' </summary>
    Public Sub CreateLogTable()

        Try
            If Not TableExists("Log") Then

                Using oFastString As New FastString
                    With oFastString
                        .Add("CREATE TABLE " & "Log")
                        .Add(" (")
                        .Add(arrID(GlobalData.gSQL))
                        .Add(",")
                        .Add(arrLEFT(GlobalData.gSQL))
                        .Add("SampleDate")
                        .Add(arrRIGHT(GlobalData.gSQL))
                        .Add(arrDATE(GlobalData.gSQL))
                        .Add(" NOT NULL ")
                        .Add(")")
                        ExecuteCommand(.Value)
                        SchemaList.Add("Log")
                        SchemaList.Add("Log~ID")
                        SchemaList.Add("Log~SampleDate")
                        If Not (GlobalData.UseMySQL Or GlobalData.UseSQLite) Then 'no primary key for MySQL or SQLite
                            .Reset_Renamed()
                            .Add("ALTER TABLE " & "Log" & " ADD CONSTRAINT " & arrLEFT(GlobalData.gSQL) & "PK_" & "Log" & arrRIGHT(GlobalData.gSQL) & " PRIMARY KEY NONCLUSTERED (ID)")
                            ExecuteCommand(.Value)
                            .Dispose()
                        End If
                    End With
                End Using
                'Add fields
                ExecuteCommand("ALTER TABLE Log ADD " & arrLEFT(GlobalData.gSQL) & "Device" & arrRIGHT(GlobalData.gSQL) & " varchar(255) NULL")  'Log Entry
                ExecuteCommand("ALTER TABLE Log ADD " & arrLEFT(GlobalData.gSQL) & "Status" & arrRIGHT(GlobalData.gSQL) & " varchar(255) NULL")  'Log Entry
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "CreateLogTable", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row into tblSprinklers, stamped with the current time. The column list and the
    ''' value list are built in two separate builders and joined at the end, so the two lists must
    ''' stay in the same order.
    ''' </summary>
    Public Sub Log_Sprinkler()
        'Insert sample into tblSprinklers

        Dim sSQL As String = ""
        Dim sDevicecode As String
        Dim iZone As Integer
        Dim iArea As Short
        Dim iField As Integer
        Dim nVal As Single
        Dim sValue As String

        Try

            ' Demo mode and an rtiVersion of zero both skip logging entirely.
            If GlobalData.gDemo Then Exit Sub
            If RTData.rtiVersion = 0 Then Exit Sub

            If GlobalData.bDatabaseReady Then

                Using oFastString As New FastString
                    Using oFieldString As New FastString()
                        ' oFieldString collects "INSERT INTO tblSprinklers(SampleDate,..." and
                        ' oFastString collects "VALUES(time,...". Each zone appends to both in
                        ' step.
                        With oFieldString
                            .Add("INSERT INTO " & "tblSprinklers")
                            .Add("(")
                            .Add("SampleDate")
                            oFastString.Add("VALUES(")   'time
                            oFastString.Add(GlobalData.Pound)
                            oFastString.Add(StdTime(Now))
                            oFastString.Add(GlobalData.Pound)
                            For iZone = 0 To RTData.rtiZoneUbound
                                iArea = RTData.rtiZoneArea(iZone)
                                ' A zone is logged only if it has an area (index 0 or more) and a
                                ' device code. Other zones add neither columns nor values, which
                                ' keeps the two lists matched.
                                If iArea >= 0 Then
                                    sDevicecode = RTData.rtsZoneDeviceCode(iZone)
                                    If sDevicecode <> "" Then
                                        ' One column name is added per SprinklerFields entry,
                                        ' using the same 16-character rule as the fertigation
                                        ' columns. Only two values are appended per zone, moisture
                                        ' and then cumulative minutes, so the lists line up only
                                        ' when SprinklerFields has exactly those two entries in
                                        ' that order.
                                        For iField = 0 To GlobalData.SprinklerFields.Length - 1
                                            .Add(",")
                                            .Add("a" & (EncodeDevice(RTData.rtsZoneDeviceCode(iZone)) & GlobalData.SprinklerFields(iField) & "_______________").Substring(0, 16) & "I")
                                        Next

                                        oFastString.Add(",")
                                        ' Under the measured strategy, moisture comes from the
                                        ' zone reading when the area is set to measure by zone,
                                        ' and from the area reading otherwise. Under any other
                                        ' strategy, the zone's calculated level is used.
                                        If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then  '3=area strategy
                                            If RTData.rtbAreaMoistureByZone(iArea) Then
                                                nVal = RTData.rtnZoneMeasuredMoistureLevel(iZone)
                                            Else
                                                nVal = RTData.rtnAreaMeasuredMoistureLevel(iArea)
                                            End If
                                        Else
                                            nVal = RTData.rtnZoneCalculatedMoistureLevel(iZone)
                                        End If
                                        ' Values are stored as whole numbers scaled by 100. For
                                        ' example, a level of 0.42 is stored as 42.
                                        sValue = RoundIt(nVal * 100)  'MoistureLevel
                                        oFastString.Add(sValue)
                                        oFastString.Add(",")
                                        sValue = RoundIt(RTData.rtiZoneCumMinutes(iZone) * 100)
                                        oFastString.Add(sValue)
                                    End If
                                End If
                            Next iZone
                            ' The first ") " closes the column list, and the second closes the
                            ' VALUES list, which was opened inside oFastString.
                            .Add(") ")
                            .Add(oFastString.Value)
                            .Add(") ")

                            sSQL = .Value
                            .Dispose()
                        End With
                    End Using
                    oFastString.Dispose()
                End Using

                If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Log Sprinkler=" & sSQL)
                ' The statement is executed after both builders are disposed. sSQL keeps the text
                ' so the Catch can log it.
                ExecuteCommand(sSQL)
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", " Log_Sprinkler SQL=" & sSQL & " ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number as text, but any value of 1,000,000,000 or more is written as "0". The
    ''' Integer parameter means a Single argument is converted to a whole number on the way in.
    ''' </summary>
    Private Function RoundIt(ByVal iNumber As Integer) As String
        If iNumber >= 1000000000 Then Return "0"
        Return iNumber
    End Function

    ''' <summary>
    ''' Finds up to five occurrences of sFolder in sText and returns the number that sits between
    ''' each occurrence and the next ".gif". Slots that are not found stay 0. Nothing is returned if
    ''' an exception occurs.
    ''' </summary>
    Public Function GetIconValueArray(ByVal sText As String, ByVal sFolder As String) As Short()
        Dim iFolderIndex, iFileIndex, iFolderLength As Integer
        Dim iValue As Short
        Dim iValueArray(4) As Short
        Dim n As Short

        Try
            'check for forecast temperatures
            iFolderLength = sFolder.Length
            iValueArray(0) = 0 : iValueArray(1) = 0 : iValueArray(2) = 0 : iValueArray(3) = 0 : iValueArray(4) = 0
            ' InStr positions start at 1. After each match the search resumes from the ".gif"
            ' position, so the next folder match must come after the previous image.
            iFileIndex = 1
            iValue = 0
            For iValue = 0 To 4
                iFolderIndex = InStr(iFileIndex, sText, sFolder, CompareMethod.Text)   'is there an image?
                If iFolderIndex > 0 Then
                    iFileIndex = InStr(iFolderIndex, sText, ".gif", CompareMethod.Text)
                    If iFileIndex > 0 Then
                        ' InStr is 1-based and Substring is 0-based, which is why the start has 1
                        ' subtracted. For example, in "x Temperatures/40.gif" the folder is found
                        ' at 3 with a length of 13 and ".gif" is found at 18. That gives start 15
                        ' and length 18-16=2, which is "40", so Val returns 40.
                        iValueArray(iValue) = Val(sText.Substring(iFolderIndex + iFolderLength - 1, iFileIndex - (iFolderIndex + iFolderLength)))
                    Else
                        ' The first missing folder or ".gif" ends the scan, and the remaining
                        ' slots keep their zero.
                        Exit For  'not found
                    End If
                Else
                    Exit For
                End If
            Next iValue
            Return iValueArray
        Catch ex As Exception
            hsWritelogEx("dalraTo", "GetIconValueArray", ex.Message)
            Return Nothing
        End Try
    End Function

#Region "SQL Statements"

    ''' <summary>
    ''' Returns the highest forecast rain value over the chosen days. A caught error returns
    ''' Nothing, which becomes 0 in a Single function.
    ''' </summary>
    Public Function ForecastedRainProbability(ByVal jStartDay As Short, ByVal jDays As Short) As Single
        'return probability of forecasted rain
        'first get relevant forecast, then strip icon names for interesting icons, then check forecasts and return highest probability

        Dim iNdx As Integer
        Dim iValueArray() As Short
        Dim iMaxDays As Short
        Dim iMaxProbability As Short
        Dim jDay As Short

        Try
            ' At most five days are held in the icon array, so the day count is capped at 5 and a
            ' negative start day is raised to 0.
            If jDays > 5 Then
                iMaxDays = 5
            Else
                iMaxDays = jDays
            End If
            If jStartDay < 0 Then
                jDay = 0
            Else
                jDay = jStartDay
            End If
            iMaxProbability = 0
            ' When the forecast sensor's Source is 1 and the weather source is "2", the value
            ' comes from ForecastRain divided by 100. Otherwise the icon numbers in the target
            ' device's string are used, provided a target device is set.
            If (RTData.rtoForecastRainSensor.Source = 1) And (RTData.rtsWeatherSource = "2") Then
                'yahoo weather forecast
                iMaxProbability = ForecastRain(jDay, iMaxDays) / 100.0
            ElseIf RTData.rtoForecastRainSensor.TargetDC <> "" Then
                iValueArray = GetIconValueArray(GlobalData.hs.DeviceString(RTData.rtoForecastRainSensor.TargetDC), "Temperatures/")
                'first check for forecasted rain (icon name)
                For iNdx = jDay To (iMaxDays - 1)
                    ' The loop runs from jDay up to iMaxDays-1, so jDays acts as an end day, not a
                    ' count. For example, start 1 with 3 days checks only indices 1 and 2; with
                    ' values {0,30,60,20,0}, it returns 60. A start at or past the end checks
                    ' nothing and returns 0.
                    If Val(iValueArray(iNdx)) > iMaxProbability Then iMaxProbability = Val(iValueArray(iNdx))
                Next iNdx
            End If
            Return iMaxProbability
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ForecastedRainProbability", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a "field is not null" test in the active back end's syntax. The SQLite and UseSQL
    ''' forms replace a null with -99999 and compare against it, so a stored -99999 also fails the
    ''' test. The final branch uses the single-argument isNull form.
    ''' </summary>
    Public Function SQLNotNull(ByVal sField As String) As String

        If GlobalData.UseSQLite Then
            Return "ifnull(" & sField & ",-99999) <> -99999"
        ElseIf GlobalData.UseMySQL Then
            Return sField & " is not null"
        ElseIf GlobalData.UseSQL Then
            Return "isNull(" & sField & ",-99999) <> -99999"
        Else
            Return "not isNull(" & sField & ")"
        End If
    End Function

    ''' <summary>
    ''' SQLite compares both sides through julianday, so the dates are compared as day numbers. The
    ''' other back ends compare gSQLSampleDate directly with the delimited literal from SQLDate. The
    ''' GE and LT versions below differ only in the operator.
    ''' </summary>
    Public Function SQLDateWhereGT(ByVal dStart As Date) As String

        If GlobalData.UseSQLite Then
            Return "(julianday(" & GlobalData.gSQLSampleDate & ") > " & "julianday(" & SQLDate(dStart) & "))"
        Else
            Return "(" & GlobalData.gSQLSampleDate & " > " & SQLDate(dStart) & ")"
        End If
    End Function

    Public Function SQLDateWhereGE(ByVal dStart As Date) As String

        If GlobalData.UseSQLite Then
            Return "(julianday(" & GlobalData.gSQLSampleDate & ") >= " & "julianday(" & SQLDate(dStart) & "))"
        Else
            Return "(" & GlobalData.gSQLSampleDate & " >= " & SQLDate(dStart) & ")"
        End If
    End Function

    Public Function SQLDateWhereLT(ByVal dStart As Date) As String

        If GlobalData.UseSQLite Then
            Return "(julianday(" & GlobalData.gSQLSampleDate & ") < " & "julianday(" & SQLDate(dStart) & "))"
        Else
            Return "(" & GlobalData.gSQLSampleDate & " < " & SQLDate(dStart) & ")"
        End If
    End Function

    ''' <summary>
    ''' Gives an expression that reduces sampledate to its day: Date() under SQLite, otherwise
    ''' Format with "yyyymmdd".
    ''' </summary>
    Public Function SQLDay() As String

        If GlobalData.UseSQLite Then
            Return "Date(sampledate)"
        Else
            Return "Format([sampledate],""yyyymmdd"")"
        End If
    End Function

    ''' <summary>
    ''' Wraps StdTime of the date in GlobalData.Pound delimiters, and under SQLite also wraps the
    ''' result in DateTime(), so the same literal can be used inside julianday by the SQLDateWhere
    ''' functions.
    ''' </summary>
    Public Function SQLDate(ByVal dStart As Date) As String

        If GlobalData.UseSQLite Then
            Return "DateTime(" & GlobalData.Pound & StdTime(dStart) & GlobalData.Pound & ")"
        Else
            Return GlobalData.Pound & StdTime(dStart) & GlobalData.Pound
        End If
    End Function
#End Region

End Module
