' Sets up and inspects the program's database on one of four backends (an OLE DB file, SQL Server,
' MySQL or SQLite), chosen by the UseSQLite, UseMySQL and UseSQL flags, with the file backend as
' the fallback. SetConnectionString must run first, because it fills DBProvider, the connection
' prefix to which the database name in gTemperatureDatabase is later appended.
' CreateDatabaseEnvironment then creates the database if it is missing and builds
' sConnectionString. It fills the SchemaList cache through GetSchema before running the
' table-creation steps. TableExists and ColumnExists answer only from that cache, so they reflect
' the schema as it was when GetSchema last ran.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports MySql
Imports MySql.Data.MySqlClient
Imports MySql.Data.Common
Imports MySql.Data.Types
Imports Mono


Partial Module Database

    Dim gLastDatabaseUpdate As DateTime
    Dim gLastDatabaseValue() As Integer
    ''' <summary>
    ''' Set to False by CreateDatabaseEnvironment just before AppendTableFields runs;
    ''' AppendTableFields rebuilds objConn only while this is True.
    ''' </summary>
    Dim bConnectionClosed As Boolean
    ''' <summary>
    ''' Cache of the schema, holding one entry per table name and one per "table~column" pair; a new
    ''' list is created before each GetSchema call.
    ''' </summary>
    Dim SchemaList As List(Of String)

    ''' <summary>
    ''' Full connection string, made of DBProvider plus the database name and, for SQLite, extra
    ''' pool and sync options.
    ''' </summary>
    Dim sConnectionString As String
    Dim LastSensorReadingDictionary As New Dictionary(Of String, String)
    Dim arrDatabaseField() As String = {"Forecast", "Wind", "Rain", "Humidity", "Temperature", "ET", "Solar", "UV", "CIcon", "F1Max", "F2Max", _
                                        "F3Max", "F4Max", "F5Max", "F1Min", "F2Min", "F3Min", "F4Min", "F5Min", "F1Rain", "F2Rain", _
                                        "F3Rain", "F4Rain", "F5Rain", "ETHour", "Source", "Flow", "WaterMeter1", "WaterMeter2", "WaterMeter3", _
                                        "WaterMeter4", "WaterMeter5", "WaterMeter6", "WaterMeter7", "WaterMeter8", "Fert1", "Fert2", "Fert3", _
                                        "Fert4", "Fert5", "Fert6", "Fert7", "Fert8", "Radiation", "ExternalInhibit", "SoilSensor1", _
                                        "SoilSensor2", "SoilSensor3", "SoilSensor4", "SoilSensor5", "SoilSensor6", "SoilSensor7", _
                                        "SoilSensor8", "DiscreteSensor1", "DiscreteSensor2", "DiscreteSensor3", "DiscreteSensor4", _
                                        "DiscreteSensor5", "DiscreteSensor6", "DiscreteSensor7", "DiscreteSensor8"}
    Dim arrID As String() = {"[ID] IDENTITY(1,1)", "ID INT IDENTITY(1,1)", "ID INTEGER AUTO_INCREMENT PRIMARY KEY", "ID INTEGER PRIMARY KEY AUTOINCREMENT"}
    Dim arrLONGSTR As String() = {" MEMO NULL ", " VARCHAR (1023) NULL ", " VARCHAR (1023) NULL ", " TEXT NULL "}
    Dim arrINT As String() = {" LONG NULL ", " INT NULL ", " INT NULL ", " INT NULL "}
    Dim arrBOOL As String() = {" BIT ", " INT NULL ", " INT NULL ", " INT NULL "}
    ''' <summary>
    ''' Identifier delimiters: the file and SQL Server dialects bracket names, as in "[Name]", while
    ''' MySQL and SQLite pad them with spaces.
    ''' </summary>
    Dim arrLEFT As String() = {"[", "[", " ", " "}
    Dim arrRIGHT As String() = {"]", "]", " ", " "}
    Dim arrFALSE As String() = {"False", "0", "0", "0"}
    Dim arrTRUE As String() = {"True", "1", "1", "1"}
    Dim arrDATE As String() = {" DATETIME", " DATETIME", " DATETIME", " TEXT"}
    Dim SQL_ACCESS As Short = 0, SQL_SQLSERVER As Short = 1, SQL_MYSQL As Short = 2, SQL_SQLLITE As Short = 3

    ''' <summary>
    ''' Closes only the first live connection it finds, checking SQLite, then MySQL, then SQL
    ''' Server, and returns right away. A backend flag whose connection object is Nothing falls
    ''' through to the next check and finally to objConn.
    ''' </summary>
    Sub CloseConnection()
        Try

            If UseSQLite And SQLiteConn IsNot Nothing Then
                SQLiteConn.Close()
                Return
            End If

            If UseMySQL And MySQLConn IsNot Nothing Then
                MySQLConn.Close()
                Return
            End If
            If UseSQL And SQLConn IsNot Nothing Then
                SQLConn.Close()
                Return
            End If
            If objConn IsNot Nothing Then
                objConn.Close()
            End If
        Catch ex As Exception
            ' Any failure while closing is handed to hsWritelogNoBlinkEx and not rethrown, so
            ' callers never see a close error.
            hsWritelogNoBlinkEx("dalraTo", "CloseConnection", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills DBProvider, the connection-string prefix that ends just where the database name or
    ''' path is appended. It also sets the date (Pound) and text (Quote) literal delimiters for the
    ''' chosen dialect.
    ''' </summary>
    Sub SetConnectionString()
        Try
            If UseSQLite Then

                DBProvider = "Data Source="
                Pound = "'"
                Quote = "'"

                Return
            End If
            If UseMySQL Then

                Pound = "'"
                Quote = "'"

                DBProvider = "SERVER=localhost;UID=" & SQLUsername & ";PASSWORD=" & _
                                                SQLPassword & ";DATABASE="
                Return
            End If

            If UseSQL Then
                ' An empty SQLUsername selects Windows integrated security. For example, with
                ' SQLSource "srv" the result is "Integrated Security=SSPI; Data Source =srv;
                ' Initial Catalog=", and the database name follows later.
                If SQLUsername = "" Then
                    DBProvider = "Integrated Security=SSPI; Data Source =" & SQLSource & _
                                 "; Initial Catalog="
                Else
                    DBProvider = "User Id=" & SQLUsername & ";Password=" & _
                                    SQLPassword & "; Data Source =" & SQLSource & _
                                    "; Initial Catalog="
                End If
                Pound = "'"
                Quote = "'"
                Return
            End If
            ' This is reached only when no server or SQLite flag is set. The file dialect wraps
            ' date literals in "#" and text in double quotes, whereas the other dialects use
            ' single quotes for both.
            Pound = "#"
            Quote = Chr(34)
            DBProvider = "Provider = Microsoft.Jet.OLEDB.4.0; Data Source="
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "SetConnectionString", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the database exists and builds sConnectionString, then loads the schema cache and
    ''' runs the table-creation and field-append steps in a fixed order. bDatabaseReady is set only
    ''' if every step finishes without an exception reaching the outer catch.
    ''' </summary>
    Sub CreateDatabaseEnvironment()
        Try
            If UseSQLite Then

                Try

                    ' For SQLite this only composes the connection string; nothing is opened or
                    ' created on this branch.
                    sConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"

                Catch ex As Exception
                    hsWritelogNoBlinkEx("dalraTo", " CreateDatabaseEnvironment SQLite", ex.Message)
                End Try

            ElseIf UseMySQL Then

                Try

                    sConnectionString = DBProvider & gTemperatureDatabase
                    MySQLConn = New MySqlConnection(sConnectionString)
                    ' On success MySQLConn is left open for later use by other code.
                    MySQLConn.Open()
                Catch ex2 As Exception
                    ' Opening with the database name failed, so connect to the server without one
                    ' and create it. Afterwards MySQLConn is Nothing, while sConnectionString
                    ' already holds the database name for later use. Errors here are rethrown to
                    ' the outer catch, which logs them and skips table setup.
                    Try
                        If MySQLConn IsNot Nothing Then
                            MySQLConn.Close()
                            MySQLConn.Dispose()
                        End If
                        ' This connection string has no DATABASE part, so it can connect even when
                        ' the database is missing.
                        Dim sConnectionString2 As String = "SERVER=localhost;UID=" & SQLUsername & ";PASSWORD=" & _
                                                            SQLPassword & ";"
                        MySQLConn = New MySqlConnection(sConnectionString2)
                        MySQLConn.Open()
                        Dim sqlq As New MySqlCommand("CREATE DATABASE " & gTemperatureDatabase, MySQLConn)
                        sqlq.ExecuteNonQuery()
                        sqlq.Dispose()
                        sqlq = Nothing
                        MySQLConn.Close()
                        MySQLConn.Dispose()
                        MySQLConn = Nothing
                    Catch ex As Exception
                        Throw
                    End Try
                End Try

            ElseIf UseSQL Then

                Try
                    sConnectionString = DBProvider & gTemperatureDatabase
                    SQLConn = New SqlConnection(sConnectionString)
                    SQLConn.Open()
                Catch ex3 As Exception
                    If SQLConn IsNot Nothing Then
                        SQLConn.Close()
                        SQLConn.Dispose()
                    End If
                    ' The fallback always uses integrated security on SQLSource, even when a
                    ' username was configured. Errors in this block are not caught here, so they
                    ' reach the outer catch and skip the table setup.
                    SQLConn = New SqlConnection("Integrated Security=SSPI; Data Source=" & SQLSource)
                    SQLConn.Open()
                    Dim sqlq2 As New SqlCommand("CREATE DATABASE " & gTemperatureDatabase, SQLConn)
                    sqlq2.ExecuteNonQuery()
                    sqlq2.Dispose()
                    sqlq2 = Nothing
                    SQLConn.Close()
                    SQLConn.Dispose()
                    SQLConn = Nothing
                End Try
            Else
                ' For the file backend, a missing file is copied from the embedded template
                ' resource. Nothing is copied when the path is empty, because an empty path cannot
                ' be a file to create.
                If Not IO.File.Exists(gTemperatureDatabase) And gTemperatureDatabase <> "" Then
                    CreateFolders(gTemperatureDatabase)
                    Dim MyStream As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("GALVOLOR.dalraTo.mdb")
                    Using FileStream As FileStream = New System.IO.FileStream(gTemperatureDatabase, IO.FileMode.OpenOrCreate)
                        ' Copies in chunks of up to 4096 bytes until Read returns 0. For example,
                        ' a 10000-byte resource is written as 4096, 4096 and then 1808 bytes.
                        Dim Buffer(4096) As Byte, ByteCnt As Integer
                        ByteCnt = MyStream.Read(Buffer, 0, 4096)
                        Do Until ByteCnt <= 0
                            FileStream.Write(Buffer, 0, ByteCnt)
                            ByteCnt = MyStream.Read(Buffer, 0, 4096)
                        Loop
                        FileStream.Close()
                    End Using
                    MyStream.Close()
                    MyStream = Nothing
                End If
                sConnectionString = DBProvider & gTemperatureDatabase
            End If
            ' The cache must be rebuilt before the Create* calls, because TableExists and
            ' ColumnExists read only SchemaList. Without a fresh list, GetSchema would append
            ' duplicate entries to the old one.
            SchemaList = New List(Of String)
            GetSchema()
            CreateStateTable()
            TraceMessage("Startup 302", False, False)
            ' The device table is created only when rtbParentIsStandAlone is True.
            If rtbParentIsStandAlone Then
                CreateDeviceTable()
            End If
            TraceMessage("Startup 303", False, False)
            CreateTemperatureTable()
            TraceMessage("Startup 304", False, False)
            CreateWindTable()
            TraceMessage("Startup 305", False, False)
            CreateLogTable()
            TraceMessage("Startup 306", False, False)
            ' Marks the connection as not closed, so the AppendTableFields call that follows does
            ' not rebuild objConn.
            bConnectionClosed = False
            AppendTableFields(False)
            bDatabaseReady = True
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", " CreateDatabaseEnvironment", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the sprinkler, water and fertilizer table steps only when rtiVersion is nonzero.
    ''' Afterwards it can rebuild objConn as a new, unopened OleDbConnection, but only when both
    ''' bConnectionClosed and bReOpenConnection are True.
    ''' </summary>
    Sub AppendTableFields(bReOpenConnection As Boolean)
        Try
            If rtiVersion <> 0 Then
                CreateSprinklerTable()
                CreateWaterTable()
                CreateFertTable()
            End If
            If bConnectionClosed And bReOpenConnection Then
                objConn = New OleDbConnection(DBProvider & gTemperatureDatabase)
            End If

        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", " AppendTableFields", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the view qryMaxID, whose one column MaxOfID holds the largest ID in tblSprinklers.
    ''' It does nothing when QueryExists already finds the view.
    ''' </summary>
    Private Sub CreateMaxIDQuery()
        Try
            If QueryExists("qryMaxID") Then
                Return
            End If
            Using SQL As New FastString
                With SQL
                    .Add("CREATE VIEW ")
                    If UseSQLite Then
                        ' SQLite alone gets IF NOT EXISTS, giving "CREATE VIEW IF NOT EXISTS
                        ' qryMaxID AS SELECT Max(ID) As MaxOfID FROM tblSprinklers". On the other
                        ' backends the statement is "CREATE VIEW qryMaxID AS ...".
                        .Add("IF NOT EXISTS ")
                    End If
                    .Add("qryMaxID")
                    .Add(" AS SELECT Max(ID) As MaxOfID FROM ")
                    .Add("tblSprinklers")
                    ExecuteCommand(.Value)
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", " CreateMaxIDQuery", ex.Message)
        End Try
    End Sub

    Private Sub CreateQuery(ByVal strDBPath As String, ByVal strSQL As String, ByVal strQryName As String)
    End Sub

    ''' <summary>
    ''' Reports whether a view with the given name exists, opening a short-lived connection of the
    ''' active backend's type. Any error, including a failure to connect, is passed to
    ''' hsWritelogNoBlinkEx and the result is False, so a False answer can also mean the check
    ''' failed.
    ''' </summary>
    Private Function QueryExists(ByVal sQuery As String) As Boolean
        Dim dtTable As DataTable = Nothing
        ' The third restriction slot carries the view name, so GetSchema("views") returns only
        ' matching rows, and a count above zero means the view exists.
        Dim arrFilter() As String = {Nothing, Nothing, sQuery}
        Try
            If UseSQLite Then
                Using sqlConnection1 As New Mono.Data.Sqlite.SqliteConnection
                    sqlConnection1.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                    sqlConnection1.Open()
                    ' The name is bound as a parameter rather than joined into the SQL.
                    ' ExecuteScalar returns the first column of the first matching row, or Nothing
                    ' when no row matches.
                    Using sqlCommand1 As New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM sqlite_master WHERE type = 'view' AND name=@name", sqlConnection1)
                        sqlCommand1.Parameters.AddWithValue("@name", sQuery)
                        Try
                            Dim resp As Object = sqlCommand1.ExecuteScalar()
                            If IsDBNull(resp) Then
                                Return False
                            Else
                                If resp Is Nothing Then
                                    Return False
                                End If
                                Return resp.ToString <> ""
                            End If
                            sqlCommand1.Dispose()
                        Catch
                            Return False
                        End Try
                    End Using
                    sqlConnection1.Close()
                    sqlConnection1.Dispose()
                End Using
            ElseIf UseMySQL Then
                Using objSchema As New MySqlConnection
                    objSchema.ConnectionString = DBProvider & gTemperatureDatabase
                    objSchema.Open()
                    dtTable = objSchema.GetSchema("views", arrFilter)
                    Dim bQueryExists As Boolean = dtTable.Rows.Count > 0
                    dtTable.Dispose()
                    dtTable = Nothing
                    objSchema.Close()
                    objSchema.Dispose()
                    Return bQueryExists
                End Using
            ElseIf UseSQL Then
                Using objSchema As New SqlClient.SqlConnection()
                    objSchema.ConnectionString = DBProvider & gTemperatureDatabase
                    objSchema.Open()
                    dtTable = objSchema.GetSchema("views", arrFilter)
                    Dim bQueryExists As Boolean = dtTable.Rows.Count > 0
                    dtTable.Dispose()
                    dtTable = Nothing
                    objSchema.Close()
                    objSchema.Dispose()
                    Return bQueryExists
                End Using
            Else
                Using objSchema As New OleDbConnection
                    objSchema.ConnectionString = DBProvider & gTemperatureDatabase
                    objSchema.Open()
                    dtTable = objSchema.GetSchema("views", arrFilter)
                    Dim bQueryExists As Boolean = dtTable.Rows.Count > 0
                    dtTable.Dispose()
                    dtTable = Nothing
                    objSchema.Close()
                    objSchema.Dispose()
                    Return bQueryExists
                End Using
            End If
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "QueryExists " & sQuery, ex.Message)
            dtTable = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The answer comes from the SchemaList cache, not from the database, so a table created after
    ''' the last GetSchema call reads as missing. Contains uses the default string equality, so
    ''' "tblWind" does not match "TBLWIND". If the cache is Nothing, the exception is caught and the
    ''' result is False.
    ''' </summary>
    Private Function TableExists(ByVal sTable As String) As Boolean
        '===============
        'Arguments: sTable - Table of interest

        'Action: Checks to see if the specified table exists. Returns true if it does. False if it does not
        '===============
        Try
            Return SchemaList.Contains(sTable)
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "TableExists " & sTable, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends each cell to TraceMessage as "column,value", working row by row and, within each row,
    ''' column by column.
    ''' </summary>
    Private Sub DisplayData(ByVal table As DataTable)
        For Each row As DataRow In table.Rows
            For Each col As DataColumn In table.Columns
                TraceMessage(col.ColumnName + "," + row(col).ToString, False, False)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Adds every table name to SchemaList, followed by one "table~column" entry for each of its
    ''' columns; for example, table tblWind with column Speed adds "tblWind" and then
    ''' "tblWind~Speed". All four branches run the same loop and differ only in the connection type
    ''' and its connection string.
    ''' </summary>
    Private Sub GetSchema()
        Dim dtTable As DataTable = Nothing
        ' All restriction slots stay Nothing except the third, which is set to each table name in
        ' turn before the "Columns" query so that only that table's columns come back.
        Dim arrFilter() As String = {Nothing, Nothing, Nothing, Nothing}
        Try
            If UseSQLite Then

                Using sqlConnection1 As New Mono.Data.Sqlite.SqliteConnection
                    sqlConnection1.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                    sqlConnection1.Open()
                    dtTable = sqlConnection1.GetSchema("Tables")
                    For Each sRow As DataRow In dtTable.Rows
                        Dim sFirst As String = sRow("TABLE_NAME").ToString
                        arrFilter(2) = sFirst
                        Dim dtSecond As DataTable = sqlConnection1.GetSchema("Columns", arrFilter)
                        Dim colTable As DataColumn
                        ' The table's own entry is added before its columns, so a table with no
                        ' columns still shows up in TableExists.
                        SchemaList.Add(sFirst)
                        For Each sRow2 As DataRow In dtSecond.Rows
                            colTable = dtSecond.Columns("COLUMN_NAME")
                            SchemaList.Add(sFirst & "~" & sRow2(colTable).ToString)
                        Next
                    Next
                    dtTable.Dispose()
                    dtTable = Nothing
                    sqlConnection1.Close()
                    sqlConnection1.Dispose()
                End Using
            ElseIf UseMySQL Then
                Using sqlConnection1 As New MySqlConnection
                    sqlConnection1.ConnectionString = DBProvider & gTemperatureDatabase
                    sqlConnection1.Open()
                    dtTable = sqlConnection1.GetSchema("Tables")
                    For Each sRow As DataRow In dtTable.Rows
                        Dim sFirst As String = sRow("TABLE_NAME").ToString
                        arrFilter(2) = sFirst
                        Dim dtSecond As DataTable = sqlConnection1.GetSchema("Columns", arrFilter)
                        Dim colTable As DataColumn
                        SchemaList.Add(sFirst)
                        For Each sRow2 As DataRow In dtSecond.Rows
                            colTable = dtSecond.Columns("COLUMN_NAME")
                            SchemaList.Add(sFirst & "~" & sRow2(colTable).ToString)
                        Next
                    Next
                    dtTable.Dispose()
                    dtTable = Nothing
                    sqlConnection1.Close()
                    sqlConnection1.Dispose()
                End Using
            ElseIf UseSQL Then
                Using sqlConnection1 As New SqlClient.SqlConnection
                    sqlConnection1.ConnectionString = DBProvider & gTemperatureDatabase
                    sqlConnection1.Open()
                    dtTable = sqlConnection1.GetSchema("Tables")
                    For Each sRow As DataRow In dtTable.Rows
                        Dim sFirst As String = sRow("TABLE_NAME").ToString
                        arrFilter(2) = sFirst
                        Dim dtSecond As DataTable = sqlConnection1.GetSchema("Columns", arrFilter)
                        Dim colTable As DataColumn
                        SchemaList.Add(sFirst)
                        For Each sRow2 As DataRow In dtSecond.Rows
                            colTable = dtSecond.Columns("COLUMN_NAME")
                            SchemaList.Add(sFirst & "~" & sRow2(colTable).ToString)
                        Next
                    Next
                    dtTable.Dispose()
                    dtTable = Nothing
                    sqlConnection1.Close()
                    sqlConnection1.Dispose()
                End Using
            Else
                Using sqlConnection1 As New OleDb.OleDbConnection
                    sqlConnection1.ConnectionString = DBProvider & gTemperatureDatabase
                    sqlConnection1.Open()

                    dtTable = sqlConnection1.GetSchema("Tables")
                    For Each sRow As DataRow In dtTable.Rows
                        Dim sFirst As String = sRow("TABLE_NAME").ToString
                        arrFilter(2) = sFirst
                        Dim dtSecond As DataTable = sqlConnection1.GetSchema("Columns", arrFilter)
                        Dim colTable As DataColumn
                        SchemaList.Add(sFirst)
                        For Each sRow2 As DataRow In dtSecond.Rows
                            colTable = dtSecond.Columns("COLUMN_NAME")
                            SchemaList.Add(sFirst & "~" & sRow2(colTable).ToString)
                        Next
                    Next
                    dtTable.Dispose()
                    dtTable = Nothing
                    sqlConnection1.Close()
                    sqlConnection1.Dispose()

                End Using
            End If

        Catch ex As Exception
            ' On error the cache keeps whatever entries were added before the failure, so lookups
            ' may report only some of the tables.
            hsWritelogNoBlinkEx("dalraTo", "GetSchema", ex.Message)
            dtTable = Nothing
        End Try
    End Sub 'GetSchema

    ''' <summary>
    ''' Builds the key with the same "~" separator that GetSchema uses. A table or column name that
    ''' itself contains "~" can therefore match a different pair.
    ''' </summary>
    Private Function ColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean

        'Arguments: sTable - Table of interest, sColumn - Column of intrest

        'Action: Checks to see if the specified table and column exists. Returns true if it does. False if Not

        Try
            Return SchemaList.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "ColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function


End Module
