' Builds an HTML "Annual Trend by Week" chart for one calendar year of readings stored in a
' database table. It first composes one SQL query whose shape depends on the aggregation mode and
' field. It then runs that query once per sensor against SQLite, SQL Server, MySQL or OleDb,
' folding each sensor's weekly results into one shared array of 53 week slots. The totals are
' post-processed by averaging or carrying forward, and scale values are derived from them. The
' result is rendered either through an AnnualChart object or as a row of scaled image bars above a
' month row.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite
Imports System.Collections.Generic
Imports GALVOLOR.Database

Partial Module Calendar_ASP
	''' <summary>
	''' sTable is the table queried and sField is a column name, the literal "Rain", or "~" for
	''' every zone sensor in iArea (8 means all areas). iFunction picks the aggregation described
	''' below, and sFieldTemplate is appended to each sensor code to form column names.
	''' iCalendarMode 4 only affects averaging. Any exception is logged and yields an empty string.
	''' </summary>
	Private Function WeekGraph(ByVal sTable As String, ByVal sField As String, ByVal iFunction As Short, ByVal sLabel As String, ByVal iArea As Short, ByVal sFieldTemplate As String, ByVal iCalendarMode As Short) As String
		Try
			'iFunction 0=AVG(daily Max) 1=MAX(daily Sum) 2=SUM(cumulative readingss) 3=MaxDifferential 4=Avg

			Dim iZone As Short
			Dim sSQL As String
			' After the ReDim calls these hold 53 slots each (0 to iWeeksPerYear). iWeekly is the
			' running total over all sensors, iWeeklyWorking holds one sensor's weeks, and
			' iWeeklyValueCount counts rows per week across all sensors.
			Dim iWeekly() As Integer
			Dim iWeeklyWorking() As Integer
			Dim iWeeklyValueCount() As Integer
			Dim iMax As Integer
			Dim iMin As Integer
			Dim iOffset As Integer
			Dim iWeekOf As Short
			Dim iDivisor As Short
			Dim iMultiplier As Integer
			Dim iPrecision As Short
			Dim iWeeksPerYear As Short
			Dim Value As Integer
			Dim iBegin As Short
			Dim iEnd As Short
			Dim iIndex As Short
			Dim iMonth As Short
			Dim i As Integer
			Dim Sensor As String
			Dim sFieldName As String
			Dim sBase As String
			Dim sCommand As String
			Dim sColor As String
			Dim sListing As String
			Dim sFieldKey As String
			Dim sFunction As String
			Dim bNotAddable As Boolean

			' Field matching below uses this lower-cased copy, but the "Rain" test compares sField
			' itself and is case-sensitive.
			If sField = "" Then
				sFieldKey = ""
			Else : sFieldKey = sField.ToLower
			End If
			' Modes 0 and 3 take the weekly Max, and mode 4 or a humidity field takes Avg. Modes 1
			' and 2 use Sum, though mode 2 builds its own query and never uses sFunction.
			If iFunction = 0 Or iFunction = 3 Or iFunction = 4 Then
				sFunction = "Max"
				If iFunction = 4 Or sFieldKey = "humidity" Then sFunction = "Avg"
			Else : sFunction = "Sum"
			End If
			' Fields in this set are levels rather than amounts, so later empty trailing weeks
			' repeat the last value instead of showing zero.
			bNotAddable = (sFieldKey = "humidity" Or sFieldKey = "temperature" Or sFieldKey = "solar" Or sFieldKey = "radiation")

			' Only the top-of-scale label and the decimal precision are divided by this. The bar
			' heights use the raw integers.
			If sFieldKey = "ethour" Then
				iMultiplier = 10000
			Else : iMultiplier = 100
			End If
			' A divisor of 1 leaves week numbers as they are. The Rain query returns day numbers
			' and sets this to 7.
			iDivisor = 1
			iWeeksPerYear = 52

			' Mode 2 sums one flow column per zone in the area into a single row per week,
			' labelled R0. The query has no "~" placeholder, so it is the same for every sensor
			' pass.
			If iFunction = 2 Then
				Using SQL As New FastString
					With SQL
						.Add("SELECT ")
						.Add(SQLDateDiff("7"))
						.Add(" AS R0")
						For iZone = 0 To RTData.rtiZoneUbound
							If RTData.rtiZoneArea(iZone) = iArea Or iArea = 8 Then
								.Add(",Sum(")
								.Add("a")
								' The device code is padded with "WaterFlow" and underscores and
								' cut to 16 characters. If it yields "Z3", the column becomes
								' aZ3WaterFlow_____N.
								.Add((EncodeDevice(RTData.rtsZoneDeviceCode(iZone)) + "WaterFlow_______________").Substring(0, 16))
								.Add("N) ")
								.Add("AS S")
								.Add(CStr(iZone))
							End If
						Next iZone
						.Add(" FROM ")
						.Add(sTable)
						' SQLite compares through julianday() so stored dates compare as day
						' numbers. The range runs from 1 January of the chosen year, inclusive, up
						' to 1 January of the next year, exclusive.
						If UseSQLite Then
							.Add(" WHERE ((julianday(" & gSQLSampleDate & ") >=")
							' sChartYear is an offset from the current year. "-1" selects last
							' year, and an empty string gives Val 0, which is the current year.
							.Add("julianday(" & Database.SQLDate(CDate(CStr(Now.Year + Val(sChartYear)) + "-01-01")) & ")")
							.Add(") AND (julianday(" & gSQLSampleDate & ")<")
							.Add("julianday(" & Database.SQLDate(CDate(CStr((Now.Year + Val(sChartYear)) + 1) + "-01-01")) & ")")
						Else
							.Add(" WHERE ((" & gSQLSampleDate & " >=")
							.Add(Database.SQLDate(CDate(CStr(Now.Year + Val(sChartYear)) + "-01-01")))
							.Add(") AND (" & gSQLSampleDate & "<")
							.Add(Database.SQLDate(CDate(CStr((Now.Year + Val(sChartYear)) + 1) + "-01-01")))
						End If
						.Add("))")
						.Add(" GROUP BY ")
						.Add(SQLDateDiff("7"))
						sSQL = .Value
						.Dispose()
					End With
				End Using
			Else : If sField = "Rain" Then
					' Rain is grouped per day, taking each day's Max. The reading loop later folds
					' those day numbers into weeks.
					Using SQL As New FastString
						With SQL
							.Add("SELECT ")
							' DISTINCTROW is Access/Jet SQL syntax and is only emitted when gSQL
							' is 0.
							If gSQL = 0 Then .Add("DISTINCTROW ")
							.Add(SQLDateDiff("1"))
							.Add(" AS WeekOf, ")
							.Add("Max(")
							.Add(sField)
							.Add(") AS SumOf FROM ")
							.Add(sTable)
							If UseSQLite Then
								' The start bound is a strict ">" in this query and the general
								' one, unlike the ">=" in the mode 2 query.
								.Add(" WHERE ((julianday(" & gSQLSampleDate & ")>")
								.Add("julianday(" & Database.SQLDate(CDate(CStr(Now.Year + Val(sChartYear)) + "-01-01")) & ")")
								.Add(") AND (julianday(" & gSQLSampleDate & ")<")
								.Add("julianday(" & Database.SQLDate(CDate(CStr((Now.Year + Val(sChartYear)) + 1) + "-01-01")) & ")")
							Else
								.Add(" WHERE ((" & gSQLSampleDate & ">")
								.Add(Database.SQLDate(CDate(CStr(Now.Year + Val(sChartYear)) + "-01-01")))
								.Add(") AND (" & gSQLSampleDate & "<")
								.Add(Database.SQLDate(CDate(CStr((Now.Year + Val(sChartYear)) + 1) + "-01-01")))
							End If
							.Add("))")
							.Add("GROUP BY ")
							.Add(SQLDateDiff("1"))
							sSQL = .Value
							.Dispose()
						End With
					End Using
					' Day numbers become week slots through Int(WeekOf / 7) in the reading loop.
					iDivisor = 7
				Else
					' This is the general query, which aggregates sField per week with sFunction.
					' If sField is "~", each sensor pass replaces it with that sensor's column
					' name.
					Using SQL As New FastString

						'Build SELECT Statement
						With SQL
							.Add("SELECT ")
							If gSQL = 0 Then .Add("DISTINCTROW ")
							.Add(SQLDateDiff("7"))
							.Add(" AS WeekOf, ")
							.Add(sFunction)
							.Add("(")
							.Add(sField)
							.Add(") AS SumOf FROM ")
							.Add(sTable)
							If UseSQLite Then
								.Add(" WHERE ((julianday(" & gSQLSampleDate & ")>")
								.Add("julianday(" & Database.SQLDate(CDate(CStr(Now.Year + Val(sChartYear)) + "-01-01")) & ")")
								.Add(") AND (julianday(" & gSQLSampleDate & ")<")
								.Add("julianday(" & Database.SQLDate(CDate(CStr((Now.Year + Val(sChartYear)) + 1) + "-01-01")) & ")")
							Else
								.Add(" WHERE ((" & gSQLSampleDate & ">")
								.Add(Database.SQLDate(CDate(CStr(Now.Year + Val(sChartYear)) + "-01-01")))
								.Add(") AND (" & gSQLSampleDate & "<")
								.Add(Database.SQLDate(CDate(CStr((Now.Year + Val(sChartYear)) + 1) + "-01-01")))
							End If
							.Add("))")
							.Add("GROUP BY ")
							.Add(SQLDateDiff("7"))
							sSQL = .Value
							.Dispose()
						End With
					End Using
				End If
			End If

			'Read data and fill in zero (0) values by carrying the highest value forward
			ReDim iWeekly(iWeeksPerYear)
			ReDim iWeeklyWorking(iWeeksPerYear)
			ReDim iWeeklyValueCount(iWeeksPerYear)
			' iMin starts at a sentinel above any expected reading, so the first nonzero week
			' replaces it.
			iMax = 0
			iMin = 999999
			Dim aSensors As New List(Of String)

			' "~" expands to one sensor per zone in the area, and any other field is queried once
			' under its own name.
			If sField = "~" Then
				For iZone = 0 To RTData.rtiZoneUbound
					If RTData.rtiZoneArea(iZone) = iArea Or iArea = 8 Then aSensors.Add(EncodeDevice(RTData.rtsZoneDeviceCode(iZone)))
				Next iZone
			Else
				aSensors.Add(sField)
			End If

			' The totals and counts are cleared once here, not per sensor, so averages in mode 4
			' span all sensors.
			For iIndex = 0 To iWeeksPerYear
				iWeekly(iIndex) = 0
				iWeeklyValueCount(iIndex) = 0
			Next iIndex
			' The template query is kept because sSQL is rebuilt from it on each sensor pass.
			sBase = sSQL
			' The four backend branches run the same per-sensor logic and differ only in their
			' connection and command classes.
			If UseSQLite Then
				Using cn As New SqliteConnection
					' Only the SQLite connection string gets extra settings appended. The other
					' backends use DBProvider plus the database name as is.
					cn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
					cn.Open()
					For Each Sensor In aSensors
						'QUERY THE TABLE FOR RECORDS
						For iIndex = 0 To iWeeksPerYear
							' Each sensor starts from an empty working array, so only iWeekly
							' accumulates across sensors.
							iWeeklyWorking(iIndex) = 0
						Next iIndex
						' Column names are "a" plus sensor plus template, padded or cut to 17
						' characters, plus "I". Sensor "R1" with template "Temp" gives
						' aR1Temp__________I. If sensor and template are both empty, the string is
						' only 16 characters long, Substring throws, and the outer Catch returns
						' "".
						sFieldName = ("a" + Sensor + sFieldTemplate + "_______________").Substring(0, 17) + "I"
						' The "~" in the template query is replaced with this sensor's column
						' name. Queries without "~" run unchanged.
						sSQL = Replace(sBase, "~", sFieldName)
						Using cmd As New SqliteCommand(sSQL, cn)
							Using rdr As SqliteDataReader = cmd.ExecuteReader()
								' Mode 3 turns weekly maximum readings of a rising counter into
								' per-week increases. The week number indexes the array directly,
								' so it must lie in 0 to 52.
								If iFunction = 3 Then
									Do While rdr.Read
										Value = IntegerNotNull(rdr, "SumOf", 0)
										iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
										iWeeklyWorking(iWeekOf) = Value
									Loop

									' Weeks before the first nonzero week are filled with that
									' week's value, so the first difference is not a jump from
									' zero.
									For iIndex = 0 To iWeeksPerYear
										If iWeeklyWorking(iIndex) > 0 Then
											If iIndex > 0 Then
												iEnd = iIndex - 1
												For i = 0 To iEnd
													iWeeklyWorking(i) = iWeeklyWorking(iIndex)
												Next i
											End If
											Exit For
										End If
									Next iIndex
									' Weeks after the last nonzero week repeat it, so the trailing
									' differences come out as zero rather than negative.
									For iIndex = iWeeksPerYear To 0 Step -1
										If iWeeklyWorking(iIndex) > 0 Then
											If iIndex < iWeeksPerYear Then
												iBegin = iIndex + 1
												iEnd = iWeeksPerYear
												For i = iBegin To iEnd
													iWeeklyWorking(i) = iWeeklyWorking(iIndex)
												Next i
											End If
											Exit For
										End If
									Next iIndex
									' Each week becomes the next week's value minus its own,
									' clamped at zero. For readings 10, 10, 15, 15, 20 the weeks
									' get 0, 5, 0, 5, which are added into iWeekly.
									For iIndex = 0 To iWeeksPerYear - 1
										'Caluclate the difference
										iWeeklyWorking(iIndex) = iWeeklyWorking(iIndex + 1) - iWeeklyWorking(iIndex)
										If iWeeklyWorking(iIndex) < 0 Then
											iWeeklyWorking(iIndex) = 0
										End If
										iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										If iWeekly(iIndex) < 0 Then
											iWeekly(iIndex) = 0
										End If
									Next iIndex
									' Slot 52 has no following week to subtract from, so it is
									' zeroed.
									iWeeklyWorking(iWeeksPerYear) = 0
									iWeekly(iWeeksPerYear) = 0
								ElseIf iFunction = 2 Then
									' In mode 2 every column after R0 is a zone's sum for the
									' week. All of them are added together and each one counts as
									' a value.
									Do While rdr.Read
										iWeekOf = IntegerNotNull(rdr, "R0", 0)
										' A week-0 row that finds a nonzero total discards that
										' total before adding its own columns.
										If iWeekOf = 0 And iWeeklyWorking(iWeekOf) <> 0 Then
											iWeeklyWorking(iWeekOf) = 0
										End If
										' This loop starts at 1 so that the R0 week number itself
										' is not added.
										For i = 1 To rdr.FieldCount - 1
											Value = IntegerNotNull(rdr, rdr.GetName(i), 0)
											iWeeklyWorking(iWeekOf) = Value + iWeeklyWorking(iWeekOf)
											iWeeklyValueCount(iWeekOf) = iWeeklyValueCount(iWeekOf) + 1
										Next i
									Loop
									For iIndex = 0 To iWeeksPerYear - 1
										iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
									Next iIndex
									iWeekly(iWeeksPerYear) = 0
								Else
									' In modes 0, 1 and 4 each row adds its aggregate to a week
									' slot and increments that slot's count.
									Do While rdr.Read
										iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
										If iWeekOf = 0 And iWeeklyWorking(0) <> 0 Then
											iWeeklyWorking(0) = 0
										End If
										' Int floors the quotient. For Rain, day 20 goes to slot
										' Int(20 / 7) = 2 and day 364 to slot 52. With a divisor
										' of 1 the week number is used as is.
										iIndex = CShort(Int(iWeekOf / iDivisor))
										Value = IntegerNotNull(rdr, "SumOf", 0)
										iWeeklyWorking(iIndex) = Value + iWeeklyWorking(iIndex)
										iWeeklyValueCount(iIndex) = iWeeklyValueCount(iIndex) + 1
									Loop
									' Only slots 0 to 51 are added into the total. Slot 52 is
									' forced to zero, so the chart has 52 bars.
									For iIndex = 0 To iWeeksPerYear - 1
										iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
									Next iIndex
									iWeekly(iWeeksPerYear) = 0
								End If
							End Using
						End Using
					Next
				End Using
			Else : If UseSQL Then
					' This SQL Server branch repeats the SQLite logic step for step.
					Using cn As New SqlConnection
						cn.ConnectionString = DBProvider & gTemperatureDatabase
						cn.Open()

						'QUERY THE TABLE FOR RECORDS
						For Each Sensor In aSensors
							For iIndex = 0 To iWeeksPerYear
								iWeeklyWorking(iIndex) = 0
							Next iIndex
							sFieldName = ("a" + Sensor + sFieldTemplate + "_______________").Substring(0, 17) + "I"
							sSQL = Replace(sBase, "~", sFieldName)
							Using cmd As New SqlCommand(sSQL, cn)
								Using rdr As SqlDataReader = cmd.ExecuteReader()
									If iFunction = 3 Then
										Do While rdr.Read
											Value = IntegerNotNull(rdr, "SumOf", 0)
											iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
											iWeeklyWorking(iWeekOf) = Value
										Loop

										For iIndex = 0 To iWeeksPerYear
											If iWeeklyWorking(iIndex) > 0 Then
												If iIndex > 0 Then
													iEnd = iIndex - 1
													For i = 0 To iEnd
														iWeeklyWorking(i) = iWeeklyWorking(iIndex)
													Next i
												End If
												Exit For
											End If
										Next iIndex
										For iIndex = iWeeksPerYear To 0 Step -1
											If iWeeklyWorking(iIndex) > 0 Then
												If iIndex < iWeeksPerYear Then
													iBegin = iIndex + 1
													iEnd = iWeeksPerYear
													For i = iBegin To iEnd
														iWeeklyWorking(i) = iWeeklyWorking(iIndex)
													Next i
												End If
												Exit For
											End If
										Next iIndex
										For iIndex = 0 To iWeeksPerYear - 1
											'Caluclate the difference
											iWeeklyWorking(iIndex) = iWeeklyWorking(iIndex + 1) - iWeeklyWorking(iIndex)
											If iWeeklyWorking(iIndex) < 0 Then
												iWeeklyWorking(iIndex) = 0
											End If
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
											If iWeekly(iIndex) < 0 Then
												iWeekly(iIndex) = 0
											End If
										Next iIndex
										iWeeklyWorking(iWeeksPerYear) = 0
										iWeekly(iWeeksPerYear) = 0
									ElseIf iFunction = 2 Then
										Do While rdr.Read
											iWeekOf = IntegerNotNull(rdr, "R0", 0)
											If iWeekOf = 0 And iWeeklyWorking(iWeekOf) <> 0 Then
												iWeeklyWorking(iWeekOf) = 0
											End If
											For i = 1 To rdr.FieldCount - 1
												Value = IntegerNotNull(rdr, rdr.GetName(i), 0)
												iWeeklyWorking(iWeekOf) = Value + iWeeklyWorking(iWeekOf)
												iWeeklyValueCount(iWeekOf) = iWeeklyValueCount(iWeekOf) + 1
											Next i
										Loop

										For iIndex = 0 To iWeeksPerYear - 1
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										Next iIndex
										iWeekly(iWeeksPerYear) = 0
									Else
										Do While rdr.Read
											iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
											If iWeekOf = 0 And iWeeklyWorking(0) <> 0 Then
												iWeeklyWorking(0) = 0
											End If
											iIndex = CShort(Int(iWeekOf / iDivisor))
											Value = IntegerNotNull(rdr, "SumOf", 0)
											iWeeklyWorking(iIndex) = Value + iWeeklyWorking(iIndex)
											iWeeklyValueCount(iIndex) = iWeeklyValueCount(iIndex) + 1
										Loop

										For iIndex = 0 To iWeeksPerYear - 1
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										Next iIndex
										iWeekly(iWeeksPerYear) = 0
									End If
								End Using
							End Using
						Next
					End Using
				ElseIf UseMySQL Then
					' This MySQL branch repeats the same per-sensor logic.
					Using cn As New MySqlConnection
						cn.ConnectionString = DBProvider & gTemperatureDatabase
						cn.Open()

						'QUERY THE TABLE FOR RECORDS
						For Each Sensor In aSensors
							For iIndex = 0 To iWeeksPerYear
								iWeeklyWorking(iIndex) = 0
							Next iIndex
							sFieldName = ("a" + Sensor + sFieldTemplate + "_______________").Substring(0, 17) + "I"
							sSQL = Replace(sBase, "~", sFieldName)
							Using cmd As New MySqlCommand(sSQL, cn)
								Using rdr As MySqlDataReader = cmd.ExecuteReader()
									If iFunction = 3 Then
										Do While rdr.Read
											Value = IntegerNotNull(rdr, "SumOf", 0)
											iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
											iWeeklyWorking(iWeekOf) = Value
										Loop

										For iIndex = 0 To iWeeksPerYear
											If iWeeklyWorking(iIndex) > 0 Then
												If iIndex > 0 Then
													iEnd = iIndex - 1
													For i = 0 To iEnd
														iWeeklyWorking(i) = iWeeklyWorking(iIndex)
													Next i
												End If
												Exit For
											End If
										Next iIndex
										For iIndex = iWeeksPerYear To 0 Step -1
											If iWeeklyWorking(iIndex) > 0 Then
												If iIndex < iWeeksPerYear Then
													iBegin = iIndex + 1
													iEnd = iWeeksPerYear
													For i = iBegin To iEnd
														iWeeklyWorking(i) = iWeeklyWorking(iIndex)
													Next i
												End If
												Exit For
											End If
										Next iIndex
										For iIndex = 0 To iWeeksPerYear - 1
											'Caluclate the difference
											iWeeklyWorking(iIndex) = iWeeklyWorking(iIndex + 1) - iWeeklyWorking(iIndex)
											If iWeeklyWorking(iIndex) < 0 Then
												iWeeklyWorking(iIndex) = 0
											End If
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
											If iWeekly(iIndex) < 0 Then
												iWeekly(iIndex) = 0
											End If
										Next iIndex
										iWeeklyWorking(iWeeksPerYear) = 0
										iWeekly(iWeeksPerYear) = 0
									ElseIf iFunction = 2 Then
										Do While rdr.Read
											iWeekOf = IntegerNotNull(rdr, "R0", 0)
											If iWeekOf = 0 And iWeeklyWorking(iWeekOf) <> 0 Then
												iWeeklyWorking(iWeekOf) = 0
											End If
											For i = 1 To rdr.FieldCount - 1
												Value = IntegerNotNull(rdr, rdr.GetName(i), 0)
												iWeeklyWorking(iWeekOf) = Value + iWeeklyWorking(iWeekOf)
												iWeeklyValueCount(iWeekOf) = iWeeklyValueCount(iWeekOf) + 1
											Next i
										Loop

										For iIndex = 0 To iWeeksPerYear - 1
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										Next iIndex
										iWeekly(iWeeksPerYear) = 0
									Else
										Do While rdr.Read
											iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
											If iWeekOf = 0 And iWeeklyWorking(0) <> 0 Then
												iWeeklyWorking(0) = 0
											End If
											iIndex = CShort(Int(iWeekOf / iDivisor))
											Value = IntegerNotNull(rdr, "SumOf", 0)
											iWeeklyWorking(iIndex) = Value + iWeeklyWorking(iIndex)
											iWeeklyValueCount(iIndex) = iWeeklyValueCount(iIndex) + 1
										Loop

										For iIndex = 0 To iWeeksPerYear - 1
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										Next iIndex
										iWeekly(iWeeksPerYear) = 0
									End If
								End Using
							End Using
						Next
					End Using
				Else
					' This OleDb branch repeats the same logic and is used when neither SQLite,
					' SQL Server nor MySQL is selected.
					Using cn As New OleDbConnection
						cn.ConnectionString = DBProvider & gTemperatureDatabase
						cn.Open()

						'QUERY THE TABLE FOR RECORDS
						For Each Sensor In aSensors
							For iIndex = 0 To iWeeksPerYear
								iWeeklyWorking(iIndex) = 0
							Next iIndex
							sFieldName = ("a" + Sensor + sFieldTemplate + "_______________").Substring(0, 17) + "I"
							sSQL = Replace(sBase, "~", sFieldName)
							Using cmd As New OleDbCommand(sSQL, cn)
								Using rdr As OleDbDataReader = cmd.ExecuteReader()
									If iFunction = 3 Then
										Do While rdr.Read
											Value = IntegerNotNull(rdr, "SumOf", 0)
											iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
											iWeeklyWorking(iWeekOf) = Value
										Loop

										For iIndex = 0 To iWeeksPerYear
											If iWeeklyWorking(iIndex) > 0 Then
												If iIndex > 0 Then
													iEnd = iIndex - 1
													For i = 0 To iEnd
														iWeeklyWorking(i) = iWeeklyWorking(iIndex)
													Next i
												End If
												Exit For
											End If
										Next iIndex
										For iIndex = iWeeksPerYear To 0 Step -1
											If iWeeklyWorking(iIndex) > 0 Then
												If iIndex < iWeeksPerYear Then
													iBegin = iIndex + 1
													iEnd = iWeeksPerYear
													For i = iBegin To iEnd
														iWeeklyWorking(i) = iWeeklyWorking(iIndex)
													Next i
												End If
												Exit For
											End If
										Next iIndex
										For iIndex = 0 To iWeeksPerYear - 1
											'Caluclate the difference
											iWeeklyWorking(iIndex) = iWeeklyWorking(iIndex + 1) - iWeeklyWorking(iIndex)
											If iWeeklyWorking(iIndex) < 0 Then
												iWeeklyWorking(iIndex) = 0
											End If
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
											If iWeekly(iIndex) < 0 Then
												iWeekly(iIndex) = 0
											End If
										Next iIndex
										iWeeklyWorking(iWeeksPerYear) = 0
										iWeekly(iWeeksPerYear) = 0
									ElseIf iFunction = 2 Then
										Do While rdr.Read
											iWeekOf = IntegerNotNull(rdr, "R0", 0)
											If iWeekOf = 0 And iWeeklyWorking(iWeekOf) <> 0 Then
												iWeeklyWorking(iWeekOf) = 0
											End If
											For i = 1 To rdr.FieldCount - 1
												Value = IntegerNotNull(rdr, rdr.GetName(i), 0)
												iWeeklyWorking(iWeekOf) = Value + iWeeklyWorking(iWeekOf)
												iWeeklyValueCount(iWeekOf) = iWeeklyValueCount(iWeekOf) + 1
											Next i
										Loop

										For iIndex = 0 To iWeeksPerYear - 1
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										Next iIndex
										iWeekly(iWeeksPerYear) = 0
									Else
										Do While rdr.Read
											iWeekOf = IntegerNotNull(rdr, "WeekOf", 0)
											If iWeekOf = 0 And iWeeklyWorking(0) <> 0 Then
												iWeeklyWorking(0) = 0
											End If
											iIndex = CShort(Int(iWeekOf / iDivisor))
											Value = IntegerNotNull(rdr, "SumOf", 0)
											iWeeklyWorking(iIndex) = Value + iWeeklyWorking(iIndex)
											iWeeklyValueCount(iIndex) = iWeeklyValueCount(iIndex) + 1
										Loop

										For iIndex = 0 To iWeeksPerYear - 1
											iWeekly(iIndex) = iWeekly(iIndex) + iWeeklyWorking(iIndex)
										Next iIndex
										iWeekly(iWeeksPerYear) = 0
									End If
								End Using
							End Using
						Next
					End Using
				End If
			End If
			' Mode 4 divides each week's total by its row count across all sensors. Two sensors
			' reporting 2000 and 3000 for one week give 2500. In calendar mode 4 the total is
			' first multiplied by 100. Weeks with no rows stay at zero.
			If iFunction = 4 Then
				For iIndex = 0 To iWeeksPerYear - 1
					If iWeeklyValueCount(iIndex) <> 0 Then
						'Calculate weekly averages
						If iCalendarMode = 4 Then
							iWeekly(iIndex) = iWeekly(iIndex) * 100
						End If
						iWeekly(iIndex) = CInt(iWeekly(iIndex) / iWeeklyValueCount(iIndex))
					End If
				Next iIndex
			End If
			' Scanning down from week 51 to week 1, the last nonzero week is copied into every
			' later slot up to 52. Data ending at week 30 therefore shows week 30's value through
			' the rest of the year.
			If bNotAddable Then
				For iIndex = iWeeksPerYear - 1 To 1 Step -1
					If iWeekly(iIndex) <> 0 Then
						For i = iIndex + 1 To iWeeksPerYear
							iWeekly(i) = iWeekly(iIndex)
						Next i
						Exit For
					End If
				Next iIndex
			End If
			' iMax and iMin come from weeks 0 to 51. Zero weeks are ignored for iMin, so empty
			' weeks do not pull the minimum to zero.
			For iIndex = 0 To iWeeksPerYear - 1
				If iWeekly(iIndex) > iMax Then iMax = iWeekly(iIndex)
				If iWeekly(iIndex) < iMin Then
					If iWeekly(iIndex) <> 0 Then
						iMin = iWeekly(iIndex)
					End If
				End If
			Next iIndex
			' When the lowest nonzero week is larger than the spread, the chart is drawn from iMin
			' up. With min 700 and max 900, 700 > 200 and the offset is 700; with min 100 and max
			' 900 it stays 0. Empty weeks are raised to iMin so they sit on the baseline. With no
			' nonzero week at all iMin is still 999999 and iMax is 0, so this branch is skipped.
			If iMax > 0 And iMin > (iMax - iMin) Then
				iOffset = iMin
				For iIndex = 0 To iWeeksPerYear
					If iWeekly(iIndex) = 0 Then iWeekly(iIndex) = iMin
				Next iIndex
			Else
				iOffset = 0
			End If
			' The decimals shown depend on the scaled maximum. iMax 1234 with multiplier 100 is
			' 12.34, which is above 5, so one decimal is shown: 12.3.
			If (iMax / iMultiplier) > 50 Then
				iPrecision = 0
			ElseIf (iMax / iMultiplier) > 5 Then
				iPrecision = 1
			Else
				iPrecision = 2
			End If

			' Each bar is an image whose height is inserted between these two fragments.
			sColor = "<img src='/dalraTo/Images/green4.gif' Height='"
			sListing = "' Width='6'>"

			'Build HTML Table Appropriately
			Using HTML As New FastString
				With HTML
					.Add("<Table border='3'>")
					' The header spans 13 columns: one scale column plus the 12 month columns
					' below.
					.Add(FormatCell(sName & " Annual Trend by Week", TABLEHEADER, "13", "Center"))
					.Add("</tr>" & "<tr>")
					' With bFlash set, the AnnualChart object renders the week array using iMax
					' and iOffset. The image bars below are scaled from zero and do not use
					' iOffset.
					If bFlash Then
						oChart = New AnnualChart()
						oChart.Visible = False
						.Add(oChart.PopulateAnnual(sLabel, iMax, iOffset, iWeekly))
						oChart = Nothing
					Else
						.Add("<td align='center' valign='top' class='tablecellmisc'>")
						' The top-of-scale label is iMax divided by iMultiplier, rounded to iPrecision places.
						.Add(Math.Round(iMax / iMultiplier, iPrecision))
						.Add("<br><br><br>")
						.Add(sLabel)
						.Add("</td><td valign='bottom' colspan='12' class='tableroweven'>")
						Try
							' Bar heights scale to 256 pixels at iMax. A week of 450 with iMax 900
							' gives 128. When iMax is 0, every bar is 0.
							For iIndex = 0 To iWeeksPerYear - 1
								.Add(sColor)
								.Add(If(iMax > 0, Math.Round((iWeekly(iIndex) * 256) / iMax), 0))
								If Err.Number <> 0 Then
									.Add(256)
									Err.Clear()
								End If
								.Add(sListing)
								.Add("<img alt=' ' src='/dalraTo/Images/Sensors/blank1.gif'>")
							Next iIndex
						Catch ex As Exception
							hsWritelogEx("dalraTo", "WeekGraph", ex.Message)
						End Try
						.Add("</td><tr>")
						.Add("<td class='tablecellmisc'>Month</td>")
						' Twelve month cells sit under the 12-column bar cell. Single-digit months
						' get a leading space and a spacer image.
						For iMonth = 1 To 12
							.Add("<td align='center' class='tablecellmisc'>")
							If iMonth < 10 Then
								.Add("&nbsp;")
								.Add(iMonth)
								.Add("<img alt=' ' src='/dalraTo/Images/Sensors/blank1.gif' width='1'>")
							Else
								.Add(iMonth)
							End If
							.Add("</td>")
						Next iMonth
					End If

					.Add("</table>")
					sCommand = .Value
					.Dispose()
				End With
			End Using

			' On success the built table markup is the result.
			WeekGraph = sCommand
		Catch ex As Exception
			' Any failure in querying or building is logged under the function's name, and the
			' caller receives an empty string.
			hsWritelogEx("dalraTo", "WeekGraph", ex.Message)
			WeekGraph = ""
		End Try
	End Function

End Module
