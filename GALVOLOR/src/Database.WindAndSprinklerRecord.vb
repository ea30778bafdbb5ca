' Stores timestamped wind readings and trims them to the last day, finds the newest sensor sample
' date, turns numeric device codes back into letter-prefixed ones, and derives per-zone moisture
' rates and per-zone sprinkler columns. When rtiVersion is 0 no SQL runs, except that DecodeDevice
' and Compute30DayMoistureRate do no SQL at all. UpdateSprinklerTableLastRecord finds or creates
' the newest tblSprinklers row and then fills its per-zone columns in batched UPDATE statements.
' Errors are caught and logged through hsWritelogEx rather than raised.
Option Strict Off
Option Explicit On

Imports MySql.Data.Types


Partial Module Database

    Public Sub CaptureLastDatabaseDate()

        Try

            ' Without a database the last update is simply the current time.
            If rtiVersion = 0 Then
                gLastDatabaseUpdate = Now
                Exit Sub
            End If

            Dim oData As Object
            oData = ExecuteScalar("SELECT Max(ID) AS M FROM Sensors")
            ' Set before any check so that an empty Sensors table, a missing row or a non-date
            ' value all leave this fallback date in place.
            gLastDatabaseUpdate = "1/1/2000"
            If IsDBNull(oData) Then Exit Sub
            If oData Is Nothing Then Exit Sub

            Dim sLastID As String = oData
            ' The ID from the Max query is concatenated straight into the lookup for that row's
            ' sample date.
            oData = ExecuteScalar("SELECT SampleDate FROM Sensors WHERE ID=" & sLastID)
            If IsDBNull(oData) Then Exit Sub
            If oData Is Nothing Then Exit Sub
            If IsDate(oData) = False Then Exit Sub
            gLastDatabaseUpdate = oData

        Catch ex As Exception
            hsWritelogEx("dalraTo", "CaptureLastDatabaseDate", ex.Message)
        End Try

    End Sub

    Public Sub SaveWind(ByVal sWind As String)

        Try

            If rtiVersion = 0 Then Exit Sub

            Using oSQL As New FastString
                With oSQL
                    .Add("INSERT INTO ")
                    .Add("Wind")
                    .Add("(")
                    .Add("SampleDate")
                    .Add(",Wind) ")
                    .Add("VALUES(")
                    .Add(Pound)
                    .Add(StdTime(Now))
                    .Add(Pound)
                    .Add(",")
                    ' Wind is stored as an integer-scaled value: a reading of "12.5" is written as
                    ' 1250.
                    .Add(CStr(ValNum(sWind) * 100.0!))
                    .Add(")")
                    ExecuteCommand(.Value)
                    .Dispose()
                End With
            End Using

        Catch ex As Exception
            hsWritelogEx("dalraTo", "SaveWind", ex.Message)
        End Try

    End Sub

    Public Sub DeleteOldWind()

        Try

            If rtiVersion = 0 Then Exit Sub

            Dim sSQL As String
            sSQL = "DELETE "
            ' Keeps only samples from the last day: rows dated before Now minus one day are
            ' removed.
            sSQL = sSQL & " FROM Wind WHERE " & SQLDateWhereLT((DateAdd(DateInterval.Day, -1.0#, Now)))
            ExecuteCommand(sSQL)

        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeleteOldWind", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A code starting with a letter is already decoded; otherwise its leading digits are the
    ''' character code of the house letter, e.g. "655" becomes "A5".
    ''' </summary>
    Public Function DecodeDevice(ByVal sDC As String) As String

        If sDC = "" Then
            DecodeDevice = ""
            Exit Function
        End If

        Try
            Dim sTemp As String
            sTemp = sDC.Substring(0, 1).ToUpper()
            If sTemp >= "A" And sTemp <= "Z" Then
                DecodeDevice = sDC
                Exit Function
            End If

            ' An empty Rain8 house code becomes a Chr(0) prefix, which a digit-led code will not
            ' match.
            If rtsRain8HouseCode = "" Then
                sTemp = Chr(0)
            Else
                ' The prefix is the house letter's code as text: house code "B" gives "66", so
                ' "665" decodes to "B5".
                sTemp = Asc(rtsRain8HouseCode)
            End If
            ' If sDC is shorter than the prefix, Substring throws and the function returns "".
            If sDC.Substring(0, sTemp.Length) = sTemp Then
                DecodeDevice = rtsRain8HouseCode & sDC.Substring(sTemp.Length)
                Exit Function
            End If

            sTemp = Asc(rtsHouseCode)
            If sDC.Substring(0, sTemp.Length) = sTemp Then
                DecodeDevice = rtsHouseCode & sDC.Substring(sTemp.Length)
                Exit Function
            End If

            ' Short codes take a two-digit character code: "6512" gives "A12".
            If sDC.Length <= 4 Then
                DecodeDevice = Chr(CInt(CInt(sDC.Substring(0, 2)))) & sDC.Substring(2)
                Exit Function
            End If
            ' Longer codes try three digits first: "07712" gives Chr(77) "M" and "12"; "65123"
            ' reads 651, which is not below 128, so it falls through to two digits and gives
            ' "A123".
            If Val(sDC.Substring(0, 3)) < 128 Then
                DecodeDevice = Chr(CInt(CInt(sDC.Substring(0, 3)))) & sDC.Substring(3)
                Exit Function
            End If

            DecodeDevice = Chr(CInt(CInt(sDC.Substring(0, 2)))) & sDC.Substring(2)

        Catch ex As Exception
            If rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "DecodeDevice", ex.Message)
            DecodeDevice = ""
        End Try

    End Function

    Public Sub Compute30DayMoistureRate()

        Try

            Dim nMinutes As Single

            ' The divisor is the historical ET for the month, with 7.5 used when it is zero.
            rtnETHistoryMonth = ComputeHistoricalETMonth(Now)
            If rtnETHistoryMonth = 0 Then
                ' 30 days is 43200 minutes, so the default gives 43200 / 7.5 = 5760.
                nMinutes = 30 * 24 * 60 / 7.5#
            Else
                nMinutes = CSng((30 * 24 * 60) / rtnETHistoryMonth)
                ' With metric rain the rate is scaled by 25.4: an ET of 5 gives 8640 minutes, then
                ' 219456.
                If rtbMetricRain = True Then nMinutes = nMinutes * 25.4!
            End If

            Dim i As Int16
            For i = 0 To rtiZoneUbound
                If rtnZoneDrainFactor(i) = 0 Then
                    nZoneMoistureRate(i) = nMinutes
                Else
                    ' A drain factor of 0.75 leaves the base rate unchanged; 1.5 doubles it. A
                    ' zero factor uses the base rate.
                    nZoneMoistureRate(i) = CSng(CDbl(nMinutes) * (CDbl(rtnZoneDrainFactor(i)) / 0.75#))
                End If
            Next

        Catch ex As Exception
            If rtbDebugLog Then Common.hsWritelogEx("dalraTo", "Compute30DayMoistureRate", ex.Message)
        End Try

    End Sub


    Public Sub UpdateSprinklerTableLastRecord()

        Dim sSQL As String = ""

        Try

            If rtiVersion = 0 Then Exit Sub
            If gDemo Then Exit Sub

            ' A negative upper bound means there are no zones to write.
            If rtiZoneUbound < 0 Then Exit Sub

            Dim oData As Object
            Try
                oData = ExecuteScalar("SELECT * FROM qryMaxID")
                If IsDBNull(oData) Then oData = Nothing
            Catch ex As Exception
                ' A failed query is treated the same as an empty table, so a new row gets
                ' inserted.
                oData = Nothing
            End Try
            If oData Is Nothing Then
                'need to add a record here
                ExecuteCommand("INSERT INTO tblSprinklers (SampleDate) SELECT " & Pound & StdTime(Now) & Pound & " AS e")
                oData = ExecuteScalar("SELECT * FROM qryMaxID")
                If IsDBNull(oData) Then Exit Sub
                If oData Is Nothing Then Exit Sub
            End If
            Dim sLastID As String = oData

            'do any zones
            Using oSQL As New FastString()
                Dim nStartZone As Int16
                Dim nEndZone As Int16
                nStartZone = 0
                ' Up to 61 zones go in one statement; beyond that batches of 50 are used, e.g.
                ' upper bound 120 gives 0-49, 50-99 and 100-120.
                If rtiZoneUbound > 60 Then
                    nEndZone = 49
                Else
                    nEndZone = rtiZoneUbound
                End If
                Dim nTempZone As Int16
                Dim nArea As Int16
                Dim bFirst As Boolean
                Dim sDevice As String
                Dim sEncodedDevice As String
                While nStartZone <= rtiZoneUbound
                    With oSQL
                        .Add("UPDATE ")
                        .Add("tblSprinklers")
                        .Add(" SET ")
                        bFirst = True
                        For nTempZone = nStartZone To nEndZone
                            nArea = rtiZoneArea(nTempZone)
                            ' Only zones whose area index is 0 to 7 are written, since that index
                            ' selects the area's strategy and moisture arrays.
                            If nArea >= 0 And nArea <= 7 Then
                                sDevice = rtsZoneDeviceCode(nTempZone)
                                sEncodedDevice = EncodeDevice(sDevice)
                                If bFirst = False Then
                                    .Add(", ")
                                End If
                                bFirst = False
                                .Add("a")
                                ' The column name is "a", then the encoded device plus field name,
                                ' padded with underscores and cut to 16 characters, then "I".
                                .Add((sEncodedDevice & SprinklerFields(0) & "_______________").Substring(0, 16))
                                .Add("I")
                                .Add("=")
                                ' The moisture value chosen depends on the area's strategy, and it
                                ' is stored times 100 and rounded.
                                If rtiAreaControlStrategy(nArea) <> eZoneControlStrategy.CONSTRAINEDMOISTURE Then
                                    'not moisture based, or moisture constrained.
                                    .Add(CStr(System.Math.Round(rtnZoneCalculatedMoistureLevel(nTempZone) * 100)))
                                ElseIf rtbAreaMoistureByZone(nArea) = True Then
                                    'zone moisture control
                                    .Add(CStr(System.Math.Round(rtnZoneMeasuredMoistureLevel(nTempZone) * 100)))
                                Else
                                    'area moisture control
                                    .Add(CStr(System.Math.Round(rtnAreaMeasuredMoistureLevel(nArea) * 100)))
                                End If
                                .Add(",a")
                                .Add((sEncodedDevice & SprinklerFields(1) & "_______________").Substring(0, 16))
                                .Add("I")
                                .Add("=")
                                ' Cumulative minutes are stored times 100, like the moisture
                                ' value.
                                .Add(rtiZoneCumMinutes(nTempZone) * 100)
                            End If
                        Next
                        ' A batch with no qualifying zones would leave a bare SET clause, so no
                        ' statement is sent for it.
                        If bFirst = False Then
                            .Add(" WHERE ID=")
                            .Add(sLastID)
                            sSQL = .Value
                            ExecuteCommand(sSQL)
                        End If
                        ' Clears the builder so the next batch starts a fresh UPDATE.
                        .Reset_Renamed()
                        nStartZone = nEndZone + 1
                        nEndZone = nStartZone + 49
                        If nEndZone > rtiZoneUbound Then nEndZone = rtiZoneUbound
                    End With
                End While
            End Using

        Catch ex As Exception
            ' sSQL holds the last statement sent, so the log shows which batch was running when
            ' the error occurred.
            If rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "UpdateSprinklerTableLastRecord " & sSQL, ex.Message)
        End Try

    End Sub

End Module
