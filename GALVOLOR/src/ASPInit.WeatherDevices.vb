' Builds the Sensor objects for eight area water meters, eight area soil sensors, eight area
' discrete inputs, optional zone soil sensors, weather and forecast feeds, and an external inhibit
' input, filling each from dalraTo.ini through hs.GetINISetting. Most sensors start from a stored
' last reading, and each compares its value with the string its target device currently shows,
' rewriting the device with an (Init) tag when they differ. Sensors live in module-level variables
' and arrays, and most are also registered in WeatherSensorObjectCollection under keys from
' arrWeatherSensorKey, so those keys must all differ. SetLastSensorReadings runs before any
' reading is fetched, and the field-name globals and CaptureLastDatabaseDate come only after every
' sensor exists.
Partial Module ASPInit

#Region "Initialization"



#Region "ASPInit Functions"


#Region "getDevice Functions"

''' <summary>
''' Runs as one pass inside a single Try, so the order of blocks matters: a failure anywhere stops
''' the remaining sensors from being created, while everything built before it stays in place. The
''' collection is replaced on every call, which discards sensors registered by an earlier run.
''' </summary>
Public Sub FindWeatherDevices()
    ' Dictionary.Add throws on a duplicate key, so a repeated entry in arrWeatherSensorKey, or a
    ' second zone key, ends up in the Catch below.
    Try
        ' Create generic list of weather devices
        WeatherSensorObjectCollection = New Dictionary(Of String, Sensor)

        ' set initial sensors 
        SetLastSensorReadings()

        'Set Moisture by zones
        '--------------------------------------------
        Dim p As Short
        ' x holds the text form of p; it is used only for the GallonsPerCount and
        ' DontVirtualDevice keys, which therefore match the other keys built from p directly.
        Dim x As String
        ' Eight areas, 0 to 7; the area arrays need at least eight elements. INI keys use the
        ' zero-based p while Field uses p + 1, so for p = 0 the setting WaterMeter0 feeds the
        ' sensor named WaterMeter1.
        For p = 0 To 7
            x = p

            ' Water Sensors
            ' ========================================
            rtoAreaWaterSensor(p) = New Sensor
            ' Water meter sensors are kept only in rtoAreaWaterSensor and are not added to
            ' WeatherSensorObjectCollection.
            With rtoAreaWaterSensor(p)
                .Field = "WaterMeter" & p + 1
                .Current = GetLastSensorReading(rtoAreaWaterSensor(p))
                .index = 54 + p
                ' Addition binds tighter than &, so 54 + p is summed first: for p = 2 this is
                ' rtsHouseCode followed by 56, matching index 56.
                .TargetDC = rtsHouseCode & 54 + p
                ' Chr(34) removes double quotes the INI value may carry; a missing key gives an
                ' empty device reference.
                .SourceDC = Replace(hs.GetINISetting("AREA", "WaterMeter" & p, "", "dalraTo.ini"), Chr(34), "")
                .Source = MakeNumber(Replace(hs.GetINISetting("AREA", "WaterMeter" & p & "Source", "", "dalraTo.ini"), Chr(34), ""))
                .FunctionType = 29

                ' Set gallons per count
                Dim gallonsPerCount As Single
                ' Val returns 0 for text that does not start with a number, so a blank or
                ' non-numeric entry ends up in the zero check below, as does an explicit 0.
                gallonsPerCount = Val(hs.GetINISetting("AREA", "GallonsPerCount" & x, "1", "dalraTo.ini"))
                ' A zero multiplier is replaced by 1, so a stored GallonsPerCount is never zero.
                If gallonsPerCount = 0 Then
                    gallonsPerCount = 1
                End If
                .GallonsPerCount = gallonsPerCount

                ' check image
                If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 54 + p))) <> MakeNumber(.Current)) Then FormatHTML(54 + p, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            End With

            ' Soil Moisture Sensors
            ' ========================================
            rtoAreaSoilSensor(p) = New Sensor
            ' Soil sensors use indices 37 to 44 and are registered under arrWeatherSensorKey
            ' entries 13 to 20.
            With rtoAreaSoilSensor(p)
                .Field = "SoilSensor" & p + 1
                .Current = GetLastSensorReading(rtoAreaSoilSensor(p))
                .index = 37 + p
                .TargetDC = rtsHouseCode & 37 + p
                rtbAreaMoistureByZone(p) = ToBoolean(Replace(hs.GetINISetting("AREA", "MoistureByZone" & p, "0", "dalraTo.ini"), Chr(34), "")) '' moisture controls zones
                ' When moisture controls zones, the area has no measured device of its own and
                ' SourceDC stays empty.
                If rtbAreaMoistureByZone(p) = False Then
                    .SourceDC = Replace(hs.GetINISetting("AREA", "MeasuredDevice" & p, "", "dalraTo.ini"), Chr(34), "")
                Else
                    .SourceDC = ""       ' not used if we are controlling by zone
                End If
                ' Unlike the water meter, a missing source setting defaults to 9 here.
                .Source = MakeNumber(Replace(hs.GetINISetting("AREA", "MeasuredDevice" & p & "Source", 9, "dalraTo.ini"), Chr(34), ""))
                .FunctionType = 13
                ' check image
                If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 37 + p))) <> MakeNumber(.Current)) Then FormatHTML(37 + p, .Current & " <small><font color='gray'>(Init)</font></small>", False)
            End With

            ' add to dictionary
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(13 + p), rtoAreaSoilSensor(p))

            ' Discrete Sensors
            ' ========================================
            rtoAreaDiscreteSensor(p) = New Sensor
            ' Discrete inputs always start as OFF instead of a stored reading, and are registered
            ' under arrWeatherSensorKey entries 21 to 28.
            With rtoAreaDiscreteSensor(p)
                .Field = "DiscreteSensor" & p + 1
                .Current = "OFF"
                .Source = MakeNumber(Replace(hs.GetINISetting("AREA", "DontVirtualDevice" & x & "Source", "", "dalraTo.ini"), Chr(34), ""))
                ' Areas 0 to 3 use indices 33 to 36; areas 4 to 7 use 92 + p, so p = 4 gives 96
                ' and p = 7 gives 99.
                If p < 4 Then
                    .index = 33 + p
                    .TargetDC = rtsHouseCode & 33 + p
                    ' The device is hidden when its source is 0 or 5 and shown for any other
                    ' source.
                    SetHideProperty(33 + p, .Source = 0 Or .Source = 5)
                Else
                    .index = 92 + p
                    .TargetDC = rtsHouseCode & 92 + p
                    SetHideProperty(92 + p, .Source = 0 Or .Source = 5)
                End If
                ' Both SourceDC and Source come from DontVirtualDevice keys with the area number
                ' appended, such as DontVirtualDevice3 and DontVirtualDevice3Source.
                .SourceDC = Replace(hs.GetINISetting("AREA", "DontVirtualDevice" & x, "", "dalraTo.ini"), Chr(34), "")
                .FunctionType = 11

                ' check image
                If StripHTML(hs.DeviceString(.TargetDC)) <> .Current Then
                    FormatHTML(.index, .Current & " <small><font color='gray'>(Init)</font></small>", False)
                End If
            End With

            ' add to dictionary
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(21 + p), rtoAreaDiscreteSensor(p))
        Next p

        ' Zone Soil Moisture Devices
        ' ========================================
        If rtbZoneMoistureSensorsUsed = True Then
            ' The zone block runs only when zone moisture sensors are enabled; otherwise
            ' rtoZoneSoilSensor is left untouched and no ZoneSoilSensor keys exist.
            Dim u As Short
            ' rtiZoneUbound is inclusive, so a value of 3 builds four zone sensors.
            For u = 0 To rtiZoneUbound
                '  create new sensor and add to zones collection
                rtoZoneSoilSensor(u) = New Sensor
                With rtoZoneSoilSensor(u)
                    .Field = "ZoneMoistureSensor" & u + 1
                    .Current = GetLastSensorReading(rtoZoneSoilSensor(u))
                    ' The index starts at 100 while the device code uses a second house code
                    ' numbered from 1: zone u = 0 has index 100 and TargetDC rtsHouseCode2
                    ' followed by 1.
                    .index = 100 + u
                    .TargetDC = rtsHouseCode2 & u + 1
                    .SourceDC = Replace(hs.GetINISetting("AREA", "ZoneSoilSensorID" & u, "", "dalraTo.ini"), Chr(34), "")
                    ' The source is taken from the area the zone belongs to, through
                    ' rtiZoneArea(u), so every zone in an area shares that area's MeasuredDevice
                    ' source, default 9.
                    .Source = MakeNumber(Replace(hs.GetINISetting("AREA", "MeasuredDevice" & rtiZoneArea(u) & "Source", 9, "dalraTo.ini"), Chr(34), ""))
                    .FunctionType = 13

                    ' check image
                    If MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode2 & u + 1))) <> MakeNumber(.Current) Then
                        FormatHTML(100 + u, .Current & " <small><font color='gray'>(Init)</font></small>", False)
                    End If
                End With

                ' Add to collection
                WeatherSensorObjectCollection.Add("ZoneSoilSensor" & u + 1, rtoZoneSoilSensor(u))
            Next u
        End If

        ' Weather Sensors
        ' create new sensor and add to weather collection
        ' ====================================================
        ' create rain object
        rtoRainSensor = New Sensor
        ' The CSV column map is recreated here, before rain and ET, which are the only sensors in
        ' this method that add to it; its keys 4 and 2 are their slot numbers.
        gCSVColumnDictionary = New Dictionary(Of Short, String)

        With rtoRainSensor
            .Field = "Rain"
            .Current = GetLastSensorReading(rtoRainSensor)
            .index = 68
            .TargetDC = rtsHouseCode & 68
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(4), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(4) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            ' Weather slots share one numbering: the same number selects the arrWeatherSensorKey
            ' entry and the WeatherSensorSource and WeatherSensorInterval settings, 4 for rain.
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 4, 0, "dalraTo.ini"))
            ' An interval is read only for sources 3, 4 or 6; any other source forces an interval
            ' of 1.
            If .Source = 3 Or .Source = 4 Or .Source = 6 Then
                .Interval = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorInterval" & 4, "1", "dalraTo.ini"))
            Else
                .Interval = 1
            End If

            ' Interval 4 records the rain device reference as CSV column 4, and interval 3 marks
            ' the sensor with a Cumulative of -1; other intervals leave both untouched.
            If .Interval = 4 Then
                gCSVColumnDictionary.Add(4, .SourceDC)
            ElseIf .Interval = 3 Then
                .Cumulative = -1
            End If

            ' Define Ftype
            .FunctionType = 4

            ' check image
            If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 68))) <> MakeNumber(.Current)) Then FormatHTML(68, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            ' add to collection
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(4), rtoRainSensor)
        End With

        ' WIND
        rtoWindSensor = New Sensor
        ' Wind, humidity and temperature follow the rain pattern without interval handling, using
        ' slots 3, 1 and 0 with a default source of 0.
        With rtoWindSensor
            .Field = "Wind"
            .Current = GetLastSensorReading(rtoWindSensor)
            .index = 67
            .TargetDC = rtsHouseCode & 67
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(3), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(3) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 3, 0, "dalraTo.ini"))
            .FunctionType = 2

            ' check image
            If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 67))) <> MakeNumber(.Current)) Then FormatHTML(67, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            ' add to collection
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(3), rtoWindSensor)

        End With

        ' HUMIDITY
        rtoHumiditySensor = New Sensor
        With rtoHumiditySensor
            .Field = "Humidity"
            .Current = GetLastSensorReading(rtoHumiditySensor)
            .index = 71
            .TargetDC = rtsHouseCode & 71
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(1), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(1) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 1, 0, "dalraTo.ini"))
            .FunctionType = 6

            ' check image
            If MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 71))) <> MakeNumber(.Current) Then FormatHTML(71, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            ' add to collection
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(1), rtoHumiditySensor)
        End With

        ' TEMPERATURE
        rtoTemperatureSensor = New Sensor
        With rtoTemperatureSensor
            .Field = "Temperature"
            .Current = GetLastSensorReading(rtoTemperatureSensor)
            .index = 69
            .TargetDC = rtsHouseCode & 69
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(0), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(0) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 0, 0, "dalraTo.ini"))
            .FunctionType = 0

            ' check image
            If MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 69))) <> MakeNumber(.Current) Then FormatHTML(69, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            ' add to collection
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(0), rtoTemperatureSensor)
        End With

        ' SOLAR
        rtoSolarSensor = New Sensor
        ' Solar uses slot 5, and its source default is an empty string that goes through
        ' MakeNumber.
        With rtoSolarSensor
            .Current = GetLastSensorReading(rtoSolarSensor)
            .index = 70
            .TargetDC = rtsHouseCode & 70
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(5), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(5) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 5, "", "dalraTo.ini"))
            .FunctionType = 0
            ' The solar field name global is set here, while the other field-name globals are set
            ' after all sensors are built.
            rtsSolarField = "Solar"
            .Field = "Solar"
            ' check image
            If MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 70))) <> MakeNumber(.Current) Then FormatHTML(70, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(5), rtoSolarSensor)
        End With

        ' ET 
        rtoETSensor = New Sensor
        ' ET takes its device code from index 77 and sets index only after loading its readings;
        ' its source defaults to 7.
        With rtoETSensor
            .FunctionType = 23
            .Field = "ET"
            .TargetDC = rtsHouseCode & 77 'use eto device code
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(2), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(2) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 2, 7, "dalraTo.ini"))
            ' For sources 3, 4 or 6 the interval comes from settings and rtbReportETStatus is
            ' turned on; this method never turns that flag off again.
            If .Source = 3 Or .Source = 4 Or .Source = 6 Then
                ' define intervals
                .Interval = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorInterval" & 2, "1", "dalraTo.ini"))
                ' flag for automatically generated daily ET
                rtbReportETStatus = True
            Else
                ' Other sources get interval 0, whereas rain falls back to 1.
                .Interval = 0
            End If

            ' Interval 4 records the ET device reference as CSV column 2.
            If .Interval = 4 Then
                gCSVColumnDictionary.Add(2, .SourceDC)
            End If

            ' Stored ET values are divided by 100: a stored 25 gives 0.25. Current is also rounded
            ' to two decimals, so a stored 12.345 gives 0.12.
            .Cumulative = GetDailyCumSensorReading(rtoETSensor) / 100
            .Current = Math.Round(GetLastSensorReading(rtoETSensor) / 100, 2)
            .index = 77
            ' check image
            If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 77))) <> MakeNumber(.Current)) Then
                FormatHTML(77, .Current & " <small><font color='gray'>(Init)</font></small>", False)
            End If

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(2), rtoETSensor)

        End With

        ' UV
        rtoUVSensor = New Sensor
        With rtoUVSensor
            .Field = "UV"
            .Current = GetLastSensorReading(rtoUVSensor)
            .index = 78
            .TargetDC = rtsHouseCode & 78
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(6), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(6) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            ' The value read here stays only for version 2, which reads the same setting again;
            ' version 1 ignores the setting, and any other version sets the source to 0.
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 6, 10, "dalraTo.ini"))

            If rtiVersion = 2 Then
                ' automatically configure
                .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 6, 10, "dalraTo.ini"))
            ElseIf rtiVersion = 1 Then
                ' go to original lookup for pre-configured preference
                If rtsZipCode = "" Then
                    ' set to none if w-underground is not yet configured
                    .Source = 0
                Else
                    ' default source in v1
                    .Source = 10
                End If
            Else
                .Source = 0
            End If
            .FunctionType = 13

            ' check image
            If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 78))) <> MakeNumber(.Current)) Then FormatHTML(78, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            ' add to collection
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(6), rtoUVSensor)
        End With

        ' RADIATION
        rtoRadiationSensor = New Sensor
        ' Radiation uses slot 7 with a default source of 9.
        With rtoRadiationSensor
            .Field = "Radiation"
            .Current = GetLastSensorReading(rtoRadiationSensor)
            .index = 79
            .TargetDC = rtsHouseCode & 79
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(7), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(7) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 7, 9, "dalraTo.ini"))
            .FunctionType = 13

            ' check image
            If (MakeNumber(StripHTML(hs.DeviceString(rtsHouseCode & 79))) <> MakeNumber(.Current)) Then FormatHTML(79, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            ' add to collection
            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(7), rtoRadiationSensor)

        End With

        ' CURRENT ICON
        rtoCurrentIconSensor = New Sensor
        With rtoCurrentIconSensor
            .Field = "CIcon"
            ' GetLastForecastReading is keyed by Field, so Field must be assigned before Current
            ' in each forecast-style sensor.
            .Current = GetLastForecastReading(.Field)
            .index = 72
            .TargetDC = rtsHouseCode & 72
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(8), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(8) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 8, 1, "dalraTo.ini"))

            ' check image
            If hs.DeviceString(rtsHouseCode & 72) <> .Current Then FormatHTML(72, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            .FunctionType = 13

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(8), rtoCurrentIconSensor)

        End With

        ' FORECAST ICON
        rtoForecastIconSensor = New Sensor
        ' The forecast icon reads slot 12, while the max, min and rain forecasts below use slots
        ' 9, 10 and 11.
        With rtoForecastIconSensor
            .Field = "Forecast"
            .index = 73
            .TargetDC = rtsHouseCode & 73
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(12), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(12) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 12, 1, "dalraTo.ini"))
            .Current = GetLastForecastReading(.Field)

            ' check image
            If hs.DeviceString(rtsHouseCode & 73) <> .Current Then FormatHTML(73, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            .FunctionType = 13

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(12), rtoForecastIconSensor)

        End With

        ' FORECAST MAX
        rtoForecastMaxSensor = New Sensor
        With rtoForecastMaxSensor
            .Field = "ForecastMax"
            .index = 74
            .TargetDC = rtsHouseCode & 74
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(9), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(9) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 9, 1, "dalraTo.ini"))
            .Current = GetLastForecastReading(.Field)
            .FunctionType = 13

            ' check image
            If hs.DeviceString(rtsHouseCode & 74) <> .Current Then FormatHTML(74, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(9), rtoForecastMaxSensor)

        End With

        ' FORECAST MIN
        rtoForecastMinSensor = New Sensor
        With rtoForecastMinSensor
            .Field = "ForecastMin"
            .Current = GetLastForecastReading(.Field)
            .index = 75
            .TargetDC = rtsHouseCode & 75
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(10), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(10) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 10, 1, "dalraTo.ini"))
            .FunctionType = 13

            ' check image
            If hs.DeviceString(rtsHouseCode & 75) <> .Current Then FormatHTML(75, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(10), rtoForecastMinSensor)

        End With

        ' FORECAST RAIN
        rtoForecastRainSensor = New Sensor
        With rtoForecastRainSensor
            .Field = "ForecastRain"
            .Current = GetLastForecastReading(.Field)
            .index = 76
            .TargetDC = rtsHouseCode & 76
            .SourceDC = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(11), "", "dalraTo.ini"), Chr(34), "")
            .Station = Replace(hs.GetINISetting("Homeseer Devices", arrWeatherSensorKey(11) & "_Station", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & 11, 1, "dalraTo.ini"))
            .FunctionType = 13

            ' check image
            If hs.DeviceString(rtsHouseCode & 76) <> .Current Then FormatHTML(76, .Current & " <small><font color='gray'>(Init)</font></small>", False)

            WeatherSensorObjectCollection.Add(arrWeatherSensorKey(11), rtoForecastRainSensor)
        End With

        ' External Inhibit Device
        rtoDiscreteSensor = New Sensor
        ' The external inhibit input is built like an area discrete input at index 86 but is not
        ' added to WeatherSensorObjectCollection.
        With rtoDiscreteSensor
            .Field = "ExternalInhibit"
            .Current = "OFF"
            .index = 86
            .TargetDC = rtsHouseCode & 86
            ' Its settings come from the DONTS section with no number appended to the key.
            .SourceDC = Replace(hs.GetINISetting("DONTS", "DontVirtualDevice", "", "dalraTo.ini"), Chr(34), "")
            .Source = MakeNumber(Replace(hs.GetINISetting("DONTS", "DontVirtualDeviceSource", "", "dalraTo.ini"), Chr(34), ""))
            SetHideProperty(86, .Source = 0 Or .Source = 5)
            .FunctionType = 11

            ' check image
            If StripHTML(hs.DeviceString(rtsHouseCode & 86)) <> .Current Then FormatHTML(86, .Current & " <small><font color='gray'>(Init)</font></small>", False)
        End With


        ' These field-name globals repeat the Field strings given to the sensors above, so
        ' renaming a Field means changing the matching global as well.
        sRainField = "Rain"
        sWindField = "Wind"
        sHumidityField = "Humidity"
        sETField = "ET"
        rtsTemperatureField = "Temperature"
        sCurrentIconField = "CIcon"
        sForecastIconField = "Forecast"
        sForecastMaxField = "ForecastMax"
        sForecastMinField = "ForecastMin"
        sForecastRainField = "ForecastRain"

        ' Call this to set frequently updated device reference for lastdatabaseentry
        CaptureLastDatabaseDate()
    Catch ex As Exception
        ' Only the message is logged and the exception is not rethrown, so the caller continues
        ' with whatever sensors were built before the failure.
        hsWritelogEx("dalraTo", "FindWeatherDevices", ex.Message)
    End Try
End Sub


#End Region

#End Region
#End Region

End Module
