Imports GALVOLOR
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient

''' <summary>
''' The database layer on the two engines that run here: SQLite (UseSQL=3) and MySQL (UseSQL=2) on
''' the local MariaDB that .ci/run starts, logged in as dalrato/dalrato. Each test starts the layer
''' the way RegisterCallback2 does on a database of its own, and afterwards starts it again on the
''' fixture's SQLite file, so the running program goes on with its own database.
''' </summary>
<Collection("Program")>
Public Class DatabaseTests
    Private Const MYSQL_LOGIN As String = "dalrato"
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
    End Sub

    ''' <summary>RegisterCallback2's order: SetDatabaseType, login, SetConnectionString, GetDatabasePath, CreateDatabaseEnvironment.</summary>
    Private Shared Sub StartDatabase(ByVal sUseSQL As String, ByVal sDatabase As String, ByVal sLogin As String)
        Database.SetDatabaseType(sUseSQL)
        GlobalData.SQLUsername = sLogin
        GlobalData.SQLPassword = sLogin
        Database.SetConnectionString()
        GlobalData.gTemperatureDatabase = ASPInit.GetDatabasePath(sDatabase)
        Database.CreateDatabaseEnvironment()
    End Sub

    ''' <summary>
    ''' Runs the body on a new database of the engine (version 2, which keeps every history table),
    ''' with the program's log captured in sLog, then puts the fixture's database back.
    ''' </summary>
    Private Sub OnNewDatabase(ByVal sUseSQL As String, ByVal oBody As Action(Of String))
        oProgram.StartTrial()
        Dim sName As String = "dalrato_t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        If sUseSQL = "3" Then sName = Path.Combine(oProgram.DataPath, "Data", "dalraTo", sName)
        Dim sFixtureDatabase As String = GlobalData.gTemperatureDatabase
        Dim iVersion As Short = RTData.rtiVersion
        Dim oLog As New StringWriter()
        Try
            RTData.rtiVersion = 2
            GlobalData.Debugtso = oLog
            StartDatabase(sUseSQL, sName, MYSQL_LOGIN)
            GlobalData.Debugtso = Nothing
            oBody(oLog.ToString)
        Finally
            GlobalData.Debugtso = Nothing
            RTData.rtiVersion = iVersion
            If sUseSQL = "2" Then
                Using oServer As New MySqlConnection("SERVER=localhost;UID=" & MYSQL_LOGIN & ";PASSWORD=" & MYSQL_LOGIN)
                    oServer.Open()
                    Using oDrop As New MySqlCommand("DROP DATABASE IF EXISTS " & sName, oServer)
                        oDrop.ExecuteNonQuery()
                    End Using
                End Using
            End If
            StartDatabase("3", sFixtureDatabase, "")
        End Try
    End Sub

    ''' <summary>Runs one statement on the current database, values as parameters @p0, @p1…</summary>
    Private Shared Sub Run(ByVal sSQL As String, ParamArray aValues() As Object)
        Dim oConnection As System.Data.Common.DbConnection
        If GlobalData.UseSQLite Then
            oConnection = New SqliteConnection(GlobalData.DBProvider & GlobalData.gTemperatureDatabase)
        Else
            oConnection = New MySqlConnection(GlobalData.DBProvider & GlobalData.gTemperatureDatabase)
        End If
        Using oConnection
            oConnection.Open()
            Using oCommand As System.Data.Common.DbCommand = oConnection.CreateCommand()
                oCommand.CommandText = sSQL
                For i As Integer = 0 To aValues.Length - 1
                    Dim oParameter As System.Data.Common.DbParameter = oCommand.CreateParameter()
                    oParameter.ParameterName = "@p" & i
                    oParameter.Value = aValues(i)
                    oCommand.Parameters.Add(oParameter)
                Next
                oCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A zone's state saved twice (insert, then update) and read back; a Log row shown on /log.</summary>
    Private Sub StartsAndKeepsStateAndLog(ByVal sStartLog As String)
        Assert.True(GlobalData.bDatabaseReady)
        Assert.DoesNotContain("ExecuteCommand", sStartLog)
        Database.SaveStateToDB("Q9", True, Now, False, True, 3, 17, 1, 2, True, 5, False, 6, 7, 8, True, 9, True, 10, 0.25, 1, Now, Now, False, 4)
        Assert.Equal("17", Database.GetRunTimeFromDB("Q9"))
        Database.SaveStateToDB("Q9", True, Now, False, True, 3, 23, 1, 2, True, 5, False, 6, 7, 8, True, 9, True, 10, 0.25, 1, Now, Now, False, 4)
        Assert.Equal("23", Database.GetRunTimeFromDB("Q9"))
        Database.LogAction("Q9", "Valve On")
        Assert.Contains(">Valve On<", oProgram.GetPage("/log"))
    End Sub

    <Fact>
    Public Sub SqliteStartsAndKeepsStateAndLog()
        OnNewDatabase("3", AddressOf StartsAndKeepsStateAndLog)
        Assert.True(GlobalData.UseSQLite)
    End Sub

    <Fact>
    Public Sub MySqlCreatesTheDatabaseAndKeepsStateAndLog()
        OnNewDatabase("2", AddressOf StartsAndKeepsStateAndLog)
    End Sub

    ''' <summary>DeleteOldWind drops samples older than a day (the date comparison differs by engine).</summary>
    <Theory>
    <InlineData("3")>
    <InlineData("2")>
    Public Sub OldWindIsDeleted(ByVal sUseSQL As String)
        OnNewDatabase(sUseSQL,
            Sub(sLog As String)
                Database.SaveWind("12")
                Run("INSERT INTO Wind (SampleDate, Wind) VALUES (@p0, @p1)", Common.StdTime(Now.AddDays(-2)), 5000)
                Database.DeleteOldWind()
                Assert.Equal(12S, Database.AverageWind(3 * 24 * 60))
            End Sub)
    End Sub

    ''' <summary>UpdateSensorReading writes into the newest Sensors row, which the forecast reads back.</summary>
    <Theory>
    <InlineData("3")>
    <InlineData("2")>
    Public Sub SensorReadingIsWrittenAndReadBack(ByVal sUseSQL As String)
        OnNewDatabase(sUseSQL,
            Sub(sLog As String)
                Database.UpdateSensorReading("ForecastMax", "21|23")
                Database.SetLastSensorReadings()
                Assert.StartsWith("21|23|", Database.GetLastForecastReading("ForecastMax"))
            End Sub)
    End Sub

    ''' <summary>The rain of the last hour is the newest running total 30 to 150 minutes old less the first one at least 30 minutes older.</summary>
    <Theory>
    <InlineData("3")>
    <InlineData("2")>
    Public Sub RainLastHourTakesTheNewestPair(ByVal sUseSQL As String)
        OnNewDatabase(sUseSQL,
            Sub(sLog As String)
                Run("INSERT INTO Sensors (SampleDate, Rain) VALUES (@p0, @p1)", Common.StdTime(Now.AddMinutes(-35)), 125)
                Run("INSERT INTO Sensors (SampleDate, Rain) VALUES (@p0, @p1)", Common.StdTime(Now.AddMinutes(-70)), 100)
                Run("INSERT INTO Sensors (SampleDate, Rain) VALUES (@p0, @p1)", Common.StdTime(Now.AddMinutes(-100)), 90)
                Assert.Equal(0.25, Database.RainLastHour(), 3)
            End Sub)
    End Sub

    ''' <summary>The annual wind chart (/calendar, house code, 67_A) numbers this year's weeks from 1 January on each engine.</summary>
    <Theory>
    <InlineData("3")>
    <InlineData("2")>
    Public Sub AnnualChartShowsThisWeeksWind(ByVal sUseSQL As String)
        OnNewDatabase(sUseSQL,
            Sub(sLog As String)
                Dim bFlash As Boolean = GlobalData.gUseFlash
                Try
                    GlobalData.gUseFlash = False
                    Run("INSERT INTO Sensors (SampleDate, Wind) VALUES (@p0, @p1)", Common.StdTime(New Date(Now.Year, 6, 15)), 1500)
                    ' days 1 and 4 of the year fall in its first week, whose bar shows the larger, as the next (carried on) does
                    Run("INSERT INTO Sensors (SampleDate, Wind) VALUES (@p0, @p1)", Common.StdTime(New Date(Now.Year, 1, 2)), 1100)
                    Run("INSERT INTO Sensors (SampleDate, Wind) VALUES (@p0, @p1)", Common.StdTime(New Date(Now.Year, 1, 5)), 1200)
                    Dim sPage As String = oProgram.GetPage("/calendar" & RTData.rtsHouseCode & "67_A")
                    Assert.Contains("tablecellmisc'>15<", sPage)
                    Dim aBars = Text.RegularExpressions.Regex.Matches(sPage, "green4.gif' Height='(\d+)'")
                    Assert.Equal(aBars(1).Groups(1).Value, aBars(0).Groups(1).Value)
                Finally
                    GlobalData.gUseFlash = bFlash
                End Try
            End Sub)
    End Sub

    ''' <summary>The start's BackupDB(True) copies the SQLite file into Backup once the copy is 3 days old, keeping the old copy as .bak.</summary>
    <Fact>
    Public Sub BackupKeepsACopyOfTheDatabase()
        Dim sBackup As String = Path.Combine(oProgram.DataPath, "Backup", Path.GetFileName(GlobalData.gTemperatureDatabase))
        File.Delete(sBackup)
        File.Delete(sBackup & ".bak")
        Database.BackupDB(True)
        Assert.True(File.Exists(sBackup))
        Database.BackupDB(True)
        Assert.False(File.Exists(sBackup & ".bak"))
        File.SetLastWriteTime(sBackup, Now.AddDays(-3))
        Database.BackupDB(True)
        Assert.True(File.Exists(sBackup & ".bak"))
        Assert.True(File.GetLastWriteTime(sBackup) > Now.AddDays(-1))
    End Sub
End Class
