' Records fertigation use per hour and reports a zone's seven-day water use from the log tables.
' UpdateFertTableLastRecord finds or creates the tblFertigation row for the current hour. It then
' rewrites that row with each zone's meter growth since the hour's baseline and with per-area
' totals, building the same UPDATE text for whichever of SQLite, SQL Server, MySQL or OleDb is
' selected. The baseline array rtiZoneFertMeterReadingHour is shared state that is reset only when
' a new hour row is inserted, so later calls in the same hour keep overwriting that row with
' growing totals. WaterUse7Days sums a zone's flow column over the last week and formats it with
' units.
Imports System.Data.Common
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Partial Module Database

	Public Sub UpdateFertTableLastRecord()

	' Declared outside the Try so the Catch can log the encoded device code that was being
	' processed when the failure happened.
	Dim z As String = ""

	Try

		' Returns without touching the database when rtiVersion is 0 or in demo mode.
		If rtiVersion = 0 Then Exit Sub

		If gDemo Then Exit Sub

		Dim a, x, s As String
		Dim c, l As Int32
		Dim iArea As Int16
		Dim zAmount(7) As Int32
		Dim iZone As Short

		For iArea = 0 To 7

			zAmount(iArea) = 0

		Next

		Dim fsSQL As New FastString

		Try

			' Nothing is recorded unless at least one zone exists and the fert dictionary has
			' entries. The date bound is today at midnight plus Now.Hour hours, so at 14:37 it
			' matches rows dated 14:00 today or later.
			If rtiZoneUbound >= 0 And rtoFertDictionary.Count > 0 Then

				a = "SELECT ID FROM tblFertigation WHERE "

				a &= SQLDateWhereGE(DateAdd(DateInterval.Hour, Now.Hour, DateSerial(Now.Year, Now.Month, Now.Day)))

			Else

				Exit Sub

			End If

			Dim o As Object = ExecuteScalar(a)

			' With no row for this hour yet, the current readings become the hour's baseline, a
			' row dated now is inserted, and the same query runs again to get its ID. Because
			' baseline and reading are now equal, every zone's amount written below starts at 0.
			If o Is Nothing Then

				For iZone = 0 To rtiZoneUbound

					rtiZoneFertMeterReadingHour(iZone) = rtiZoneFertMeterReading(iZone)

				Next

				Dim commandArray(4) As String
				commandArray(0) = "INSERT INTO tblFertigation (SampleDate) SELECT "
				commandArray(1) = Pound
				commandArray(2) = StdTime(Now)
				commandArray(3) = Pound
				commandArray(4) = " AS e"

				ExecuteCommand(String.Concat(commandArray))

				Dim v As Object = ExecuteScalar(a)

				' If the inserted row cannot be read back, the update is abandoned.
				If v IsNot Nothing AndAlso Not IsDBNull(v) Then
					l = CInt(v)
				Else
					If rtbDebugLog Then
						hsWritelog("dalraTo Debug", "Unable to Add Fert Table Record")
					End If

					Exit Sub
				End If

			Else
				l = CInt(o)

			End If

			Dim z1 As String = "SELECT * FROM tblWater WHERE ID=" & l

			' Each branch opens its own connection from DBProvider and gTemperatureDatabase and
			' builds an identical UPDATE. Only the SQLite connection string adds version, pooling
			' and synchronous settings.
			If UseSQLite Then

				Using conn As New SqliteConnection

					Using cmd As New SqliteCommand(z1, conn)

						conn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"

						conn.Open()

						Using reader As SqliteDataReader = cmd.ExecuteReader()

							Using fsSQL2 As New FastString

								With fsSQL2

									.Add("UPDATE tblFertigation SET ")

									.Add("SampleDate")
									.Add("=")
									.Add(Pound)
									.Add(StdDate(Now))
									.Add(Pound)

									s = ","

									' A zone's column name is 'a', then the first 16 characters of
									' its encoded device code followed by the Fertigation padding,
									' then 'I'. For an encoded code AB this gives
									' aABFertigation___I. The padding is 26 characters, so
									' Substring(0, 16) never runs short, and long codes are cut
									' off.
									For iZone = 0 To rtiZoneUbound

										iArea = rtiZoneArea(iZone)

										' Zones whose area is outside 0 to 7 get no column and add
										' nothing to any area total.
										If iArea >= 0 And iArea < 8 Then

											x = rtsZoneDeviceCode(iZone)

											z = EncodeDevice(x)

											' Growth since the hour's baseline. A reading that
											' fell or stayed the same counts as 0. Example:
											' baseline 1200 and reading 1350 give c = 150, which
											' is written as 15000 and added to the zone's area
											' total.
											If rtiZoneFertMeterReadingHour(iZone) < rtiZoneFertMeterReading(iZone) Then

												c = rtiZoneFertMeterReading(iZone) - rtiZoneFertMeterReadingHour(iZone)

											Else
												c = 0
											End If

											'zQ as integer in hundredths of gallons/liters

											zAmount(iArea) += c

											.Add(s)
											.Add("a" & (z & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(c * 100))

										End If

									Next

									' Areas with a non-empty fert device code get a column holding
									' their zones' summed growth times 100. Areas without a code
									' are skipped, even if zones point to them.
									For iArea = 0 To 7

										If rtsAreaFertDeviceCode(iArea) <> "" Then

											.Add(s)
											.Add("a" & (rtsAreaFertDeviceCode(iArea) & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(zAmount(iArea) * 100))

										End If

									Next

									.Add(" WHERE ID=")
									.Add(CStr(l))

									a = .Value

									.Dispose()

								End With

							End Using

						End Using

					End Using

				End Using

			ElseIf UseSQL Then

				Using conn As New SqlClient.SqlConnection

					Using cmd As New SqlClient.SqlCommand(z1, conn)

						conn.ConnectionString = DBProvider & gTemperatureDatabase

						conn.Open()

						Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()

							Using fsSQL2 As New FastString

								With fsSQL2

									.Add("UPDATE tblFertigation SET ")

									.Add("SampleDate")
									.Add("=")
									.Add(Pound)
									.Add(StdDate(Now))
									.Add(Pound)

									s = ","

									For iZone = 0 To rtiZoneUbound

										iArea = rtiZoneArea(iZone)

										If iArea >= 0 And iArea < 8 Then

											x = rtsZoneDeviceCode(iZone)

											z = EncodeDevice(x)

											'zQ as integer in hundredths of gallons/liters

											If rtiZoneFertMeterReadingHour(iZone) < rtiZoneFertMeterReading(iZone) Then c = rtiZoneFertMeterReading(iZone) - rtiZoneFertMeterReadingHour(iZone) Else c = 0

											zAmount(iArea) += c

											.Add(s)
											.Add("a" & (z & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(c * 100))

										End If

									Next

									For iArea = 0 To 7

										If rtsAreaFertDeviceCode(iArea) <> "" Then

											.Add(s)
											.Add("a" & (rtsAreaFertDeviceCode(iArea) & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(zAmount(iArea) * 100))

										End If

									Next

									.Add(" WHERE ID=")
									.Add(CStr(l))

									a = .Value

									.Dispose()

								End With

							End Using

						End Using

					End Using

				End Using

			ElseIf UseMySQL Then

				Using conn As New MySqlConnection

					Using cmd As New MySqlCommand(z1, conn)

						conn.ConnectionString = DBProvider & gTemperatureDatabase
						conn.Open()

						Using reader As MySqlDataReader = cmd.ExecuteReader()

							Using fsSQL2 As New FastString

								With fsSQL2

									.Add("UPDATE tblFertigation SET ")

									.Add("SampleDate")
									.Add("=")
									.Add(Pound)
									.Add(StdDate(Now))
									.Add(Pound)

									s = ","

									For iZone = 0 To rtiZoneUbound

										iArea = rtiZoneArea(iZone)

										If iArea >= 0 And iArea < 8 Then

											x = rtsZoneDeviceCode(iZone)
											z = EncodeDevice(x)

											'zQ as integer in hundredths of gallons/liters

											If rtiZoneFertMeterReadingHour(iZone) < rtiZoneFertMeterReading(iZone) Then c = rtiZoneFertMeterReading(iZone) - rtiZoneFertMeterReadingHour(iZone) Else c = 0

											zAmount(iArea) += c

											.Add(s)
											.Add("a" & (z & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(c * 100))

										End If

									Next

									For iArea = 0 To 7

										If rtsAreaFertDeviceCode(iArea) <> "" Then

											.Add(s)
											.Add("a" & (rtsAreaFertDeviceCode(iArea) & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(zAmount(iArea) * 100))

										End If

									Next

									.Add(" WHERE ID=")
									.Add(CStr(l))

									a = .Value

									.Dispose()

								End With

							End Using

						End Using

					End Using

				End Using

			Else

				Using conn As New OleDbConnection

					Using cmd As New OleDbCommand(z1, conn)

						conn.ConnectionString = DBProvider & gTemperatureDatabase
						conn.Open()

						Using reader As OleDbDataReader = cmd.ExecuteReader()

							Using fsSQL2 As New FastString

								With fsSQL2

									.Add("UPDATE tblFertigation SET ")

									.Add("SampleDate")
									.Add("=")
									.Add(Pound)
									.Add(StdDate(Now))
									.Add(Pound)

									s = ","

									For iZone = 0 To rtiZoneUbound

										iArea = rtiZoneArea(iZone)

										If iArea >= 0 And iArea < 8 Then

											x = rtsZoneDeviceCode(iZone)

											z = EncodeDevice(x)

											'zQ as integer in hundredths of gallons/liters

											If rtiZoneFertMeterReadingHour(iZone) < rtiZoneFertMeterReading(iZone) Then c = rtiZoneFertMeterReading(iZone) - rtiZoneFertMeterReadingHour(iZone) Else c = 0

											zAmount(iArea) += c

											.Add(s)
											.Add("a" & (z & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(c * 100))

										End If

									Next

									For iArea = 0 To 7

										If rtsAreaFertDeviceCode(iArea) <> "" Then

											.Add(s)
											.Add("a" & (rtsAreaFertDeviceCode(iArea) & "Fertigation_______________").Substring(0, 16) & "I")
											.Add("=")
											.Add(CStr(zAmount(iArea) * 100))

										End If

									Next

									.Add(" WHERE ID=")
									.Add(CStr(l))

									a = .Value

									.Dispose()

								End With

							End Using

						End Using

					End Using

				End Using

			End If

			' Runs the UPDATE built in the chosen branch, after that branch's Using blocks have
			' closed its connection.
			ExecuteCommand(a)

		Finally

			' Also runs when the method leaves early through Exit Sub inside this Try.
			If fsSQL IsNot Nothing Then CType(fsSQL, IDisposable).Dispose()

		End Try

	Catch ex As Exception

		If rtbDebugLog Then hsWritelogEx("dalraTo Debug", "UpdateFertTableLastRecord " & z, ex.Message)

	End Try

	End Sub

	''' <summary>
	''' iZone indexes rtsZoneDeviceCode directly, so an out-of-range zone throws, and the Catch
	''' reports it as "0".
	''' </summary>
	Public Function WaterUse7Days(ByVal iZone As Short) As String

		Dim iValue As Int32
		Dim z As String = ""

		Try

			If rtiVersion = 0 Then Return "0"

			' Uses the same column-name pattern as the fertigation columns, with the WaterFlow
			' padding and an 'N' ending. The sum covers rows dated at or after exactly seven days
			' before now.
			z = "SELECT  Sum(a" & (EncodeDevice(rtsZoneDeviceCode(iZone)) & "WaterFlow_______________").Substring(0, 16) & "N) as Q FROM tblWater WHERE "

			z &= SQLDateWhereGE(DateAdd(DateInterval.Day, -7, Now))

			Dim o As Object = ExecuteScalar(z)

			' A week with no rows gives a null sum, which is treated as 0.
			If IsDBNull(o) Then
				iValue = 0
			ElseIf o Is Nothing Then
				iValue = 0
			Else
				iValue = CInt(o)
			End If

			' Stored values are hundredths, so a sum of 12345 returns "123.45 gallons". The early
			' return and the error return give a bare "0" with no unit.
			If rtbMetricRain Then
				Return CStr(iValue / 100) & " liters"
			Else
				Return CStr(iValue / 100) & " gallons"
			End If

		Catch ex As Exception

			If rtbDebugLog Then hsWritelogEx("dalraTo Debug", "WaterUse7Days", ex.Message)

			Return "0"

		End Try

	End Function

End Module
