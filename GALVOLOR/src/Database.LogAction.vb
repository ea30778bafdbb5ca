' Writes device status changes to a Log table and reads the newest area-sensor totals back from
' the Sensors table, through whichever database provider is active. LogAction builds an INSERT
' statement from the current time, a device code and a state, runs it through ExecuteCommand, and
' can also echo the line to the hs log. GetLastAreaSensor looks up the highest Sensors ID, then
' reads the fertiliser or water-meter columns of that row. Both depend on shared module state
' (rtiVersion, bDatabaseReady, the Use* provider flags, DBProvider and gTemperatureDatabase) being
' set before they are called.
Option Strict Off
Option Explicit On

Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite
Imports System.Data.SqlClient
Imports System.Data.OleDb


Partial Module Database


  ''' <summary>
  ''' Records one device/state pair; any exception is caught and logged, so callers never see a
  ''' failure.
  ''' </summary>
  Public Sub LogAction(ByVal sDC As String, ByVal sState As String)
    Dim sSQL As String = ""
    Dim lCID As Integer
    Dim o
    Try
      ' With rtiVersion 0 nothing is stored; the pair only reaches the debug log, and only when
      ' rtbDebugLog is on.
      If rtiVersion = 0 Then
        If rtbDebugLog Then
          hsWritelog("dalraTo Debug", "LogAction " & sDC & "=" & sState)
        End If
      Else
        'drop into database version
        If bDatabaseReady Then
          ' The statement is assembled piece by piece into INSERT INTO Log
          ' (SampleDate,Device,Status) VALUES(...), with sSQL receiving the finished text.
          Using oFastString As New FastString
            With oFastString
              .Add("INSERT INTO ")
              .Add("Log")
              .Add(" (")
              .Add("SampleDate")
              .Add(",Device,Status) ")
              .Add("VALUES(")
              .Add(Pound)
              ' The timestamp from StdTime is enclosed on both sides by Pound.
              .Add(StdTime(Now))
              .Add(Pound)
              .Add(",")
              .Add(Quote)
              ' Each Quote inside the device code is doubled so the quoted literal is not closed
              ' early; the state below gets the same treatment.
              .Add(Replace(sDC, Quote, Quote & Quote))
              .Add(Quote)
              .Add(",")
              .Add(Quote)
              .Add(Replace(sState, Quote, Quote & Quote))
              .Add(Quote)
              .Add(")")
              sSQL = .Value
              .Dispose()
            End With
          End Using
          ' The full SQL text is traced before it runs, so a rejected statement can be matched in
          ' the debug log.
          If rtbDebugLog Then
            hsWritelog("dalraTo Debug", "LogAction " & sSQL)
          End If
          ExecuteCommand(sSQL)
        Else
          ' While bDatabaseReady is false the row is dropped, not queued, so those samples are
          ' lost for good.
          hsWritelog("dalraTo", "LogAction Data sample Log discarded because database schema is being adjusted")
        End If
        ' The hs echo runs whenever rtiVersion is nonzero, whether or not the database write
        ' happened, unless the parent runs stand-alone.
        If gLogActionToHS And Not rtbParentIsStandAlone Then
          lCID = hs.DeviceExists(sDC)
          ' A result of -1 or less means the code is not a known device, so the line is logged
          ' with the bare code and state.
          If lCID > -1 Then
            o = hs.GetDevice(lCID)
            ' HS3 reads location and name through oHS helpers applied to the device object o; the
            ' other branch reads them as members of the device itself.
            If HS3 Then
              With hs.GetDevice(lCID)
                Call hs.Writelog("dalraTo", sDC & "(" & oHS.Device_Location(o) & " " & oHS.Device_Name(o) & ") " & sState)
              End With
            Else
              With hs.GetDevice(lCID)
                Call hs.Writelog("dalraTo", sDC & "(" & .Location & " " & .name & ") " & sState)
              End With
            End If
          Else
            hs.Writelog("dalraTo", sDC & " " & sState)
          End If
        End If
      End If

    Catch ex As Exception
      ' sSQL is still empty if the failure came before the statement was built, so the message
      ' then shows only the method name.
      hsWritelogEx("dalraTo", "LogAction " & sSQL, ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the newest row's readings as integers; every element is zero when rtiVersion is not 2,
  ''' the table is empty, the row is missing or an error occurs.
  ''' </summary>
  Public Function GetLastAreaSensor(ByVal sSensor As String) As Integer()
    Dim bEOFNotReached As Boolean
    Dim iResults() As Integer
    Dim iXY As Short
    Dim sSQL As String
    Dim result
    Dim oMySQLConn As MySqlConnection
    Dim rs As SqliteDataReader
    Dim oSQLiteConn As SqliteConnection
    Dim cmd As SqliteCommand
    Dim getMAXAreaSensor As SqliteCommand

    Dim oCmd As SqlCommand
    Dim oCmd2 As SqlCommand
    Dim oSQLServerConn As SqlConnection
    Dim oDataReader As SqlDataReader
    Dim oDBCmd As MySqlCommand
    Dim oDBDataReader As MySqlDataReader
    Dim oDBCmd2 As MySqlCommand


    Dim oOleDbConn As OleDbConnection
    Dim oOleDbCmd As OleDbCommand
    Dim oOleDbDataReader As OleDbDataReader
    Dim oOleDbCmd2 As OleDbCommand

    Dim iStart As Short
    Dim s As String

    ' "Fert" gives eight elements, indexes 0 to 7. Any other value gives nine, where index 8 holds
    ' Flow. iStart is the last index in both cases.
    If sSensor = "Fert" Then
      s = "SELECT Fert1,Fert2,Fert3,Fert4,Fert5,Fert6,Fert7,Fert8 FROM Sensors WHERE ID="
      ReDim iResults(7)
      iStart = 7
    Else
      s = "SELECT WaterMeter1,WaterMeter2,WaterMeter3,WaterMeter4,WaterMeter5,WaterMeter6,WaterMeter7,WaterMeter8,Flow FROM Sensors WHERE ID="
      ReDim iResults(8)
      iStart = 8
    End If
    For iXY = 0 To iStart
      iResults(iXY) = 0
    Next iXY
    If rtiVersion <> 2 Then Return iResults
    Try
      ' The row is found in two steps: this scalar query gets the largest ID, and that number is
      ' then appended to s to select the row.
      sSQL = "SELECT Max(ID) FROM Sensors"
      ' SQLite, SQL Server and MySQL are tried in that order. If none of the flags is set, OleDb
      ' is used. All four branches fill the array the same way.
      If UseSQLite Then
        oSQLiteConn = New SqliteConnection()
        Using oSQLiteConn
          With oSQLiteConn
            .ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
            .Open()
          End With
          getMAXAreaSensor = New SqliteCommand(sSQL, oSQLiteConn)
          Using (getMAXAreaSensor)
            result = getMAXAreaSensor.ExecuteScalar
            getMAXAreaSensor.Dispose()
          End Using
          ' An empty table makes Max(ID) return DBNull, so the query on s is never run and the
          ' zeros remain.
          If IsDBNull(result) OrElse result Is Nothing Then
            For iXY = 0 To iStart
              iResults(iXY) = 0
            Next iXY
          Else
            s += CStr(result)

            cmd = New SqliteCommand(s, oSQLiteConn)
            Using (cmd)
              rs = cmd.ExecuteReader
              Using rs
                bEOFNotReached = rs.Read
                If bEOFNotReached Then
                  For iXY = 0 To iStart
                    ' A null or empty column becomes 0. Any other value is converted with CInt,
                    ' which rounds non-integral values. A value too large for Integer throws and
                    ' lands in the Catch.
                    If IsDBEmpty(rs, iXY) Then
                      iResults(iXY) = 0
                    Else
                      iResults(iXY) = CInt(rs.Item(iXY))
                    End If
                  Next iXY
                Else
                  For iXY = 0 To iStart
                    iResults(iXY) = 0
                  Next iXY
                End If
              End Using
            End Using

          End If
        End Using
      Else
        If UseSQL Then
          oSQLServerConn = New SqlConnection()
          Using oSQLServerConn
            With oSQLServerConn
              .ConnectionString = DBProvider & gTemperatureDatabase
              .Open()
            End With
            oCmd = New SqlCommand(sSQL, oSQLServerConn)
            Using (oCmd)
              result = oCmd.ExecuteScalar
              oCmd.Dispose()
            End Using
            If IsDBNull(result) OrElse result Is Nothing Then
              For iXY = 0 To iStart
                iResults(iXY) = 0
              Next iXY
            Else
              s += CStr(result)
              oCmd2 = New SqlCommand(s, oSQLServerConn)
              Using (oCmd2)
                With oCmd2
                  oDataReader = .ExecuteReader
                  Using oDataReader
                    bEOFNotReached = oDataReader.Read
                    If bEOFNotReached Then
                      For iXY = 0 To iStart
                        If IsDBEmpty(oDataReader, iXY) Then
                          iResults(iXY) = 0
                        Else
                          iResults(iXY) = CInt(oDataReader.Item(iXY))
                        End If
                      Next iXY
                    Else
                      For iXY = 0 To iStart
                        iResults(iXY) = 0
                      Next iXY
                    End If
                  End Using
                End With
              End Using
            End If
          End Using
        Else
          If UseMySQL Then
            oMySQLConn = New MySqlConnection()
            Using oMySQLConn
              With oMySQLConn
                .ConnectionString = DBProvider & gTemperatureDatabase
                .Open()
              End With
              oDBCmd = New MySqlCommand(sSQL, oMySQLConn)
              Using (oDBCmd)
                result = oDBCmd.ExecuteScalar
                oDBCmd.Dispose()
              End Using
              If IsDBNull(result) OrElse result Is Nothing Then
                For iXY = 0 To iStart
                  iResults(iXY) = 0
                Next iXY
              Else
                s += CStr(result)
                oDBCmd2 = New MySqlCommand(s, oMySQLConn)
                Using (oDBCmd2)
                  With oDBCmd2
                    oDBDataReader = .ExecuteReader
                    Using oDBDataReader
                      bEOFNotReached = oDBDataReader.Read
                      If bEOFNotReached Then
                        For iXY = 0 To iStart
                          If IsDBEmpty(oDBDataReader, iXY) Then
                            iResults(iXY) = 0
                          Else
                            iResults(iXY) = CInt(oDBDataReader.Item(iXY))
                          End If
                        Next iXY
                      Else
                        For iXY = 0 To iStart
                          iResults(iXY) = 0
                        Next iXY
                      End If
                    End Using
                  End With
                End Using
              End If
            End Using
          Else
            oOleDbConn = New OleDbConnection()
            Using oOleDbConn
              With oOleDbConn
                .ConnectionString = DBProvider & gTemperatureDatabase
                .Open()
              End With
              oOleDbCmd = New OleDbCommand(sSQL, oOleDbConn)
              Using (oOleDbCmd)
                result = oOleDbCmd.ExecuteScalar
                oOleDbCmd.Dispose()
              End Using
              If IsDBNull(result) OrElse result Is Nothing Then
                For iXY = 0 To iStart
                  iResults(iXY) = 0
                Next iXY
              Else
                s += CStr(result)
                oOleDbCmd2 = New OleDbCommand(s, oOleDbConn)
                Using (oOleDbCmd2)
                  With oOleDbCmd2
                    oOleDbDataReader = .ExecuteReader
                    Using oOleDbDataReader
                      bEOFNotReached = oOleDbDataReader.Read
                      If bEOFNotReached Then
                        For iXY = 0 To iStart
                          If IsDBEmpty(oOleDbDataReader, iXY) Then
                            iResults(iXY) = 0
                          Else
                            iResults(iXY) = CInt(oOleDbDataReader.Item(iXY))
                          End If
                        Next iXY
                      Else
                        For iXY = 0 To iStart
                          iResults(iXY) = 0
                        Next iXY
                      End If
                    End Using
                  End With
                End Using
              End If
            End Using
          End If
        End If
      End If
      ' Only indexes 0 to 7 are scaled, so Flow at index 8 keeps its stored value. With Option
      ' Strict Off the Double quotient is rounded back into the Integer using banker's rounding,
      ' e.g. 1234 becomes 12, 250 becomes 2 and 350 becomes 4.
      For iXY = 0 To 7
        iResults(iXY) = iResults(iXY) / 100
      Next iXY
      Return iResults

    Catch ex As Exception
      ' ReDim without Preserve discards any values already read.
      hsWritelogEx("dalraTo", "GetLastAreaSensor", ex.Message)
      ' On error every reading in the array comes back as zero.
      ReDim iResults(iStart)
      Return iResults
    End Try

  End Function

End Module
