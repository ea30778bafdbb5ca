' Builds the lookup tables that map each configured sensor's SourceDC code to its Sensor object,
' grouped by the sensor's Source value. InitSensors recreates the internal dictionary and six
' meter and switch dictionaries, then walks the eight area water, soil and discrete sensors, the
' zone soil sensors when enabled, the single discrete sensor and the weather and forecast sensors,
' and routes each one. Meter and switch entries are keyed by "M" plus SourceDC, internal entries
' by the bare SourceDC, and hub entries go through AddHubSensor into rtoBSCDeviceDictionary, which
' keeps its contents between calls. Any exception outside the two inner Try blocks ends
' registration and is logged once.
Option Strict Off
Option Explicit On
Imports Scheduler
Partial Module ASPInit

    ''' <summary>
    ''' Each sensor is dereferenced directly, so a Nothing entry raises an exception and the outer
    ''' Catch stops at that point, leaving every later sensor unregistered and the collections
    ''' partly filled.
    ''' </summary>
    Private Sub InitSensors()
        Dim intElemCtr As Short
        Dim intUnitCtr As Short
        Dim objSensor As Sensor
        Dim strDevNum As String
        Dim strBSChub As String
        Try
            ' Recreating every dictionary on each call throws away the previous run's entries, and
            ' CurrentCultureIgnoreCase makes keys such as "m12" and "M12" collide.
            InternalSensorCollection = New Generic.Dictionary(Of String, Sensor)(StringComparer.CurrentCultureIgnoreCase)
            UPBMeterCollection = New Generic.Dictionary(Of String, Generic.List(Of Sensor))(StringComparer.CurrentCultureIgnoreCase)
            UPBSwitchCollection = New Generic.Dictionary(Of String, Generic.List(Of Sensor))(StringComparer.CurrentCultureIgnoreCase)
            HSSwitchCollection = New Generic.Dictionary(Of String, Generic.List(Of Sensor))(StringComparer.CurrentCultureIgnoreCase)
            HSMeterCollection = New Generic.Dictionary(Of String, Generic.List(Of Sensor))(StringComparer.CurrentCultureIgnoreCase)
            NetMeterCollection = New Generic.Dictionary(Of String, Generic.List(Of Sensor))(StringComparer.CurrentCultureIgnoreCase)
            NetSwitchCollection = New Generic.Dictionary(Of String, Generic.List(Of Sensor))(StringComparer.CurrentCultureIgnoreCase)
            ' Source 3 sensors are registered only when Rain8UPBModules is set; with the key
            ' missing the default "" leaves the flag False.
            Dim blnUPBDefined As Boolean = hs.GetIniSetting("RAIN8SETUP", "Rain8UPBModules", "", "dalraTo.ini") <> ""
            Dim blnNetDefined As Boolean = False
            ' Checks net units 0 through rtiRain8NetMasterUbound inclusive and stops at the first
            ' non-empty value; quote characters are stripped first, so a value made only of quotes
            ' counts as empty, while a non-empty gRain8NetUnitsDefault sets the flag even without
            ' an ini entry.
            For intUnitCtr = 0 To rtiRain8NetMasterUbound
                If Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Module.Rain8Key("Rain8NetUnits", intUnitCtr), gRain8NetUnitsDefault, "dalraTo.ini"), Chr(34), "") <> "" Then
                    blnNetDefined = True
                    Exit For
                End If
            Next
            ' The loop always covers exactly indexes 0 to 7, so the three area arrays need at
            ' least eight elements.
            For intElemCtr = 0 To 7
                objSensor = rtoAreaWaterSensor(intElemCtr)
                ' There is no empty check on water sensors, so an empty SourceDC with Source 2 is
                ' stored under the bare key "M".
                strDevNum = objSensor.SourceDC
                If objSensor.Source = 3 Then
                    ' The key is "M" plus the code, so a SourceDC of "12" is filed under "M12";
                    ' meters and switches share the prefix and are kept apart only by collection.
                    If blnUPBDefined Then AppendCollection(UPBMeterCollection, "M" & strDevNum, rtoAreaWaterSensor(intElemCtr))  'Water Source
                ElseIf objSensor.Source = 2 Then
                    AppendCollection(HSMeterCollection, "M" & strDevNum, rtoAreaWaterSensor(intElemCtr))  'Water Source
                ElseIf objSensor.Source = 1 Then
                    ' Source 1 sensors are registered only when the code contains a colon; InStr
                    ' is 1-based and returns 0 when the colon is absent, so such a sensor is
                    ' dropped without a log entry.
                    strBSChub = objSensor.SourceDC
                    If InStr(strBSChub, ":") > 0 Then
                        AddHubSensor(strBSChub, rtoAreaWaterSensor(intElemCtr))  'Water Source
                    End If
                ElseIf objSensor.Source = 4 Then
                    If (blnNetDefined) Then AppendCollection(NetMeterCollection, "M" & strDevNum, rtoAreaWaterSensor(intElemCtr))  'Water Source
                End If
                objSensor = Nothing
                ' Soil sensors are keyed by the bare SourceDC in the internal dictionary; Source 3
                ' and Source 4 soil sensors are not registered anywhere.
                objSensor = rtoAreaSoilSensor(intElemCtr)
                strDevNum = objSensor.SourceDC
                If strDevNum <> "" Then
                    If objSensor.Source = 2 Then
                        AddInternalSensor(strDevNum, rtoAreaSoilSensor(intElemCtr))
                    ElseIf objSensor.Source = 1 Then
                        strBSChub = objSensor.SourceDC
                        If InStr(strBSChub, ":") > 0 Then
                            AddHubSensor(strBSChub, rtoAreaSoilSensor(intElemCtr))
                        End If
                    End If
                End If
                objSensor = Nothing
                objSensor = rtoAreaDiscreteSensor(intElemCtr)
                strDevNum = objSensor.SourceDC
                If strDevNum <> "" Then
                    If objSensor.Source = 3 Then
                        If blnUPBDefined Then AppendCollection(UPBSwitchCollection, "M" & strDevNum, rtoAreaDiscreteSensor(intElemCtr))
                    ElseIf objSensor.Source = 2 Then
                        AppendCollection(HSSwitchCollection, "M" & strDevNum, rtoAreaDiscreteSensor(intElemCtr))
                    ElseIf objSensor.Source = 1 Then
                        ' Discrete Source 1 sensors go to the hub dictionary without the colon
                        ' test that water and soil sensors pass.
                        AddHubSensor(strDevNum, rtoAreaDiscreteSensor(intElemCtr))
                    ElseIf objSensor.Source = 4 Then
                        If (blnNetDefined) Then
                            ' An exception from the net switch append is swallowed so the loop
                            ' moves on to the next area, whereas one from any other branch ends
                            ' InitSensors.
                            Try
                                AppendCollection(NetSwitchCollection, "M" & strDevNum, rtoAreaDiscreteSensor(intElemCtr))
                            Catch ex As Exception
                                'Ignore
                            End Try
                        End If
                    End If
                End If
                objSensor = Nothing
            Next intElemCtr
            ' Zone soil sensors are registered only when the flag is set, for indexes 0 through
            ' rtiZoneUbound inclusive, with the same routing as area soil sensors.
            If rtbZoneMoistureSensorsUsed Then
                For intElemCtr = 0 To rtiZoneUbound
                    objSensor = rtoZoneSoilSensor(intElemCtr)
                    strDevNum = objSensor.SourceDC
                    If strDevNum <> "" Then
                        If objSensor.Source = 2 Then
                            AddInternalSensor(strDevNum, rtoZoneSoilSensor(intElemCtr))
                        ElseIf objSensor.Source = 1 Then
                            strBSChub = objSensor.SourceDC
                            If InStr(strBSChub, ":") > 0 Then
                                AddHubSensor(strBSChub, rtoZoneSoilSensor(intElemCtr))
                            End If
                        End If
                    End If
                    objSensor = Nothing
                Next intElemCtr
            End If
            ' The single discrete sensor follows the same routing and colon-free hub rule as the
            ' area discrete sensors.
            objSensor = rtoDiscreteSensor
            strDevNum = objSensor.SourceDC
            If strDevNum <> "" Then
                If objSensor.Source = 3 Then
                    If blnUPBDefined Then AppendCollection(UPBSwitchCollection, "M" & strDevNum, rtoDiscreteSensor)
                ElseIf objSensor.Source = 2 Then
                    AppendCollection(HSSwitchCollection, "M" & strDevNum, rtoDiscreteSensor)
                ElseIf objSensor.Source = 1 Then
                    AddHubSensor(strDevNum, rtoDiscreteSensor)
                ElseIf objSensor.Source = 4 Then
                    If (blnNetDefined) Then
                        Try
                            AppendCollection(NetSwitchCollection, "M" & strDevNum, rtoDiscreteSensor)
                        Catch ex As Exception
                            'Ignore
                        End Try
                    End If
                End If
            End If
            objSensor = Nothing
            ' A Source 4 code of two or three characters goes to the internal dictionary; the
            ' first test wins, so "1:4" with Source 4 is internal, "A:12" with any Source goes to
            ' the hub, and a one-character code without a colon is not registered.
            If Len(rtoHumiditySensor.SourceDC) > 1 And Len(rtoHumiditySensor.SourceDC) < 4 And rtoHumiditySensor.Source = 4 Then
                AddInternalSensor(rtoHumiditySensor.SourceDC, rtoHumiditySensor)  'Sensor Source     
            ElseIf rtoHumiditySensor.SourceDC <> "" Then
                If InStr(rtoHumiditySensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoHumiditySensor.SourceDC, rtoHumiditySensor)
                End If
            End If
            ' The code is logged before routing, so it appears in the debug log whether or not the
            ' temperature sensor ends up registered.
            If rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "Init Temp Sensor Device = " & rtoTemperatureSensor.SourceDC)
            If Len(rtoTemperatureSensor.SourceDC) > 1 And Len(rtoTemperatureSensor.SourceDC) < 4 And rtoTemperatureSensor.Source = 4 Then
                AddInternalSensor(rtoTemperatureSensor.SourceDC, rtoTemperatureSensor)  'Sensor Source     
            ElseIf rtoTemperatureSensor.SourceDC <> "" Then
                If InStr(rtoTemperatureSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoTemperatureSensor.SourceDC, rtoTemperatureSensor)
                End If
            End If
            If Len(rtoRainSensor.SourceDC) > 1 And Len(rtoRainSensor.SourceDC) < 4 And rtoRainSensor.Source = 4 Then
                AddInternalSensor(rtoRainSensor.SourceDC, rtoRainSensor)  'Sensor Source     
            ElseIf rtoRainSensor.SourceDC <> "" Then
                If InStr(rtoRainSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoRainSensor.SourceDC, rtoRainSensor)
                End If
            End If
            If Len(rtoWindSensor.SourceDC) > 1 And Len(rtoWindSensor.SourceDC) < 4 And rtoWindSensor.Source = 4 Then
                AddInternalSensor(rtoWindSensor.SourceDC, rtoWindSensor)  'Sensor Source     
            ElseIf rtoWindSensor.SourceDC <> "" Then
                If InStr(rtoWindSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoWindSensor.SourceDC, rtoWindSensor)
                End If
            End If
            If Len(rtoSolarSensor.SourceDC) > 1 And Len(rtoSolarSensor.SourceDC) < 4 And rtoSolarSensor.Source = 4 Then
                AddInternalSensor(rtoSolarSensor.SourceDC, rtoSolarSensor)  'Sensor Source     
            ElseIf rtoSolarSensor.SourceDC <> "" Then
                If InStr(rtoSolarSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoSolarSensor.SourceDC, rtoSolarSensor)
                End If
            End If
            If Len(rtoETSensor.SourceDC) > 1 And Len(rtoETSensor.SourceDC) < 4 And rtoETSensor.Source = 4 Then
                AddInternalSensor(rtoETSensor.SourceDC, rtoETSensor)  'Sensor Source     
            ElseIf rtoETSensor.SourceDC <> "" Then
                If InStr(rtoETSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoETSensor.SourceDC, rtoETSensor)
                End If
            End If
            ' The current icon sensor has only the internal branch, so a hub code for it is never
            ' registered.
            If Len(rtoCurrentIconSensor.SourceDC) > 1 And Len(rtoCurrentIconSensor.SourceDC) < 4 And rtoCurrentIconSensor.Source = 4 Then
                AddInternalSensor(rtoCurrentIconSensor.SourceDC, rtoCurrentIconSensor)  'Sensor Source     
            End If
            If Len(rtoUVSensor.SourceDC) > 1 And Len(rtoUVSensor.SourceDC) < 4 And rtoUVSensor.Source = 4 Then
                AddInternalSensor(rtoUVSensor.SourceDC, rtoUVSensor)  'Sensor Source     
            ElseIf rtoUVSensor.SourceDC <> "" Then
                If InStr(rtoUVSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoUVSensor.SourceDC, rtoUVSensor)
                End If
            End If
            If Len(rtoRadiationSensor.SourceDC) > 1 And Len(rtoRadiationSensor.SourceDC) < 4 And rtoRadiationSensor.Source = 4 Then
                AddInternalSensor(rtoRadiationSensor.SourceDC, rtoRadiationSensor)  'Sensor Source     
            ElseIf rtoRadiationSensor.SourceDC <> "" Then
                If InStr(rtoRadiationSensor.SourceDC, ":") > 0 Then
                    AddHubSensor(rtoRadiationSensor.SourceDC, rtoRadiationSensor)
                End If
            End If
            ' The four forecast sensors likewise register only through the internal branch.
            If Len(rtoForecastIconSensor.SourceDC) > 1 And Len(rtoForecastIconSensor.SourceDC) < 4 And rtoForecastIconSensor.Source = 4 Then
                AddInternalSensor(rtoForecastIconSensor.SourceDC, rtoForecastIconSensor)  'Sensor Source     
            End If
            If Len(rtoForecastMaxSensor.SourceDC) > 1 And Len(rtoForecastMaxSensor.SourceDC) < 4 And rtoForecastMaxSensor.Source = 4 Then
                AddInternalSensor(rtoForecastMaxSensor.SourceDC, rtoForecastMaxSensor)  'Sensor Source     
            End If
            If Len(rtoForecastMinSensor.SourceDC) > 1 And Len(rtoForecastMinSensor.SourceDC) < 4 And rtoForecastMinSensor.Source = 4 Then
                AddInternalSensor(rtoForecastMinSensor.SourceDC, rtoForecastMinSensor)  'Sensor Source     
            End If
            If Len(rtoForecastRainSensor.SourceDC) > 1 And Len(rtoForecastRainSensor.SourceDC) < 4 And rtoForecastRainSensor.Source = 4 Then
                AddInternalSensor(rtoForecastRainSensor.SourceDC, rtoForecastRainSensor)  'Sensor Source     
            End If

        Catch ex As Exception
            ' Only the message is logged, and the dictionaries keep whatever entries were added
            ' before the failure.
            hsWritelogEx("dalraTo", "InitSensors", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A second sensor with the same SourceDC, compared without case, is not added; the first one
    ''' keeps the entry and the remaining sensors are still processed.
    ''' </summary>
    Private Sub AddInternalSensor(ByVal sSourceDC As String, ByVal oSensor As Sensor)
        ' Dictionary.Add raises on an existing key, and that would reach the Catch in InitSensors
        ' and end registration, so the check keeps a duplicate from stopping the remaining
        ' sensors.
        If Not InternalSensorCollection.ContainsKey(sSourceDC) Then InternalSensorCollection.Add(sSourceDC, oSensor)
    End Sub

    ''' <summary>
    ''' rtoBSCDeviceDictionary is not recreated by InitSensors, so it may already hold the hub key.
    ''' Sensors sharing a hub key end up in one Collection.
    ''' </summary>
    Private Sub AddHubSensor(ByVal sHubKey As String, ByVal oSensor As Sensor)
        ' The Collection is created on the first use of a key so the next line can always append
        ' to it.
        If Not rtoBSCDeviceDictionary.ContainsKey(sHubKey) Then rtoBSCDeviceDictionary.Add(sHubKey, New Microsoft.VisualBasic.Collection)
        ' Collection.Add without a key simply appends, and because the dictionary survives between
        ' calls, running InitSensors again adds each hub sensor to its Collection a second time.
        rtoBSCDeviceDictionary.Item(sHubKey).Add(oSensor)
    End Sub

End Module
