' Totals fertilizer use over the last 30 days for the zones that belong to the areas listed under
' a given key. The key selects a list of area numbers from RTData.rtoFertDictionary. Each area is
' matched against RTData.rtiZoneArea to find zone indexes, and each matching zone's "Q"+index
' column is added from the first row of the query. The query is gFertSQL plus a date filter. It
' runs against whichever backend the GlobalData flags pick, with the same loop repeated for each
' provider's reader. The sum is divided by 100 and returned as a string.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite

Partial Module Database

    ''' <summary>
    ''' Returns "0" for an unknown key, an empty gFertSQL, a zero rtiVersion or any exception.
    ''' Returns "" when the query yields no row. Otherwise returns the scaled total.
    ''' </summary>
    Public Function FertUse30Days(ByVal sDC As String) As String
    Dim lTotal As Long

    Dim dicFert As List(Of Int16)

    Try

        ' The list found under the key is the set of areas whose zones are summed; a missing key
        ' ends the call before any database work.
        If RTData.rtoFertDictionary.ContainsKey(sDC) Then
            dicFert = RTData.rtoFertDictionary(sDC)
        Else
            Return "0"
        End If

        If gFertSQL = "" OrElse RTData.rtiVersion = 0 Then
            Return "0"
        End If

        Dim sSQL As String = gFertSQL
        ' "WHERE " is joined straight onto gFertSQL, so gFertSQL must end with a separator for
        ' valid SQL. The condition comes from SQLDateWhereGE given the moment 30 days before now.
        sSQL = sSQL & "WHERE " & SQLDateWhereGE(DateAdd(DateInterval.Day, -30, Now))

        ' Flags are tested in order: SQLite, then SQL Server, then MySQL, with OleDb as the
        ' fallback. The first true flag wins.
        If GlobalData.UseSQLite = True Then
            Using sqlTemperaturedb As New SqliteConnection()
                Using sqlCmd As New SqliteCommand(sSQL, sqlTemperaturedb)
                    ' The connection string is set after the command is built but before Open,
                    ' which is the point the provider needs it.
                    sqlTemperaturedb.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                    sqlTemperaturedb.Open()
                    Using SQLDR As SqliteDataReader = sqlCmd.ExecuteReader
                        ' Only the first row is used; any further rows are ignored.
                        If SQLDR.Read = False Then
                            Return ""
                        End If
                        Dim lFert As Long
                        lTotal = 0
                        ' A zone is counted once for every listed area equal to its area, so a
                        ' repeated area adds its zones twice. Example: list {2} with rtiZoneArea =
                        ' {1,2,2} reads Q1 and Q2.
                        For Each iArea As Int16 In dicFert
                            For i As Int16 = 0 To RTData.rtiZoneUbound
                                If RTData.rtiZoneArea(i) = iArea Then


                                    ' A null or empty column contributes zero rather than failing
                                    ' the conversion.
                                    If IsDBEmpty(SQLDR, "Q" & i) Then
                                        lFert = 0
                                    Else
                                        ' A value outside Int32 range makes CInt throw, which is
                                        ' caught below and yields "0".
                                        lFert = CInt(SQLDR("Q" & i))
                                    End If


                                    lTotal = lTotal + lFert
                                End If
                            Next
                        Next
                    End Using
                End Using
            End Using
        ElseIf GlobalData.UseSQL = True Then
            ' Same summing as the SQLite branch, through SqlClient types.
            Using sqlTemperaturedb As New SqlConnection()
                Using sqlCmd As New SqlCommand(sSQL, sqlTemperaturedb)
                    sqlTemperaturedb.ConnectionString = DBProvider & gTemperatureDatabase
                    sqlTemperaturedb.Open()
                    Using SQLDR As SqlDataReader = sqlCmd.ExecuteReader
                        If SQLDR.Read = False Then
                            Return ""
                        End If
                        Dim lFert As Long
                        lTotal = 0
                        For Each iArea As Int16 In dicFert
                            For i As Int16 = 0 To RTData.rtiZoneUbound
                                If RTData.rtiZoneArea(i) = iArea Then

                                    If IsDBEmpty(SQLDR, "Q" & i) Then
                                        lFert = 0
                                    Else
                                        lFert = CInt(SQLDR("Q" & i))
                                    End If


                                    lTotal = lTotal + lFert
                                End If
                            Next
                        Next
                    End Using
                End Using
            End Using
        ElseIf GlobalData.UseMySQL = True Then
            ' Same summing, through the MySQL provider.
            Using conWeather As New MySqlConnection()
                Using cmdWeather As New MySqlCommand(sSQL, conWeather)
                    conWeather.ConnectionString = DBProvider & gTemperatureDatabase
                    conWeather.Open()
                    Using SQLDR As MySqlDataReader = cmdWeather.ExecuteReader
                        If SQLDR.Read = False Then
                            Return ""
                        End If
                        Dim lFert As Long
                        lTotal = 0
                        For Each iArea As Int16 In dicFert
                            For i As Int16 = 0 To RTData.rtiZoneUbound
                                If RTData.rtiZoneArea(i) = iArea Then

                                    If IsDBEmpty(SQLDR, "Q" & i) Then
                                        lFert = 0
                                    Else
                                        lFert = CInt(SQLDR("Q" & i))
                                    End If


                                    lTotal = lTotal + lFert
                                End If
                            Next
                        Next
                    End Using
                End Using
            End Using
        Else
            ' Fallback for any other setup, using OleDb with the same summing.
            Using conWeather As New OleDbConnection()

                Using cmdWeather As New OleDbCommand(sSQL, conWeather)
                    conWeather.ConnectionString = DBProvider & gTemperatureDatabase
                    conWeather.Open()

                    Using SQLDR As OleDbDataReader = cmdWeather.ExecuteReader
                        If SQLDR.Read = False Then
                            Return ""
                        End If
                        Dim lFert As Long
                        lTotal = 0
                        For Each iArea As Int16 In dicFert
                            For i As Int16 = 0 To RTData.rtiZoneUbound
                                If RTData.rtiZoneArea(i) = iArea Then

                                    If IsDBEmpty(SQLDR, "Q" & i) Then
                                        lFert = 0
                                    Else
                                        lFert = CInt(SQLDR("Q" & i))
                                    End If


                                    lTotal = lTotal + lFert
                                End If
                            Next
                        Next
                    End Using
                End Using
            End Using
        End If

        ' Long divided by 100 gives a Double, converted to String on return. For example, 1234
        ' becomes 12.34, written with the current culture's decimal separator.
        Return lTotal / 100

    Catch ex As Exception
        ' The failure is only logged when rtbDebugLog is set; the caller just sees "0".
        If RTData.rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "FertUse30Days", ex.Message)

        Return "0"
    End Try

    End Function

End Module
