Partial Module Common
    '*******************************************************************************************
    '* 
    '*  hsForm
    '*  hsQueryString
    '*  FormatWaterTank

    '*******************************************************************************************

    ''' <summary>
    ''' Posted form value of sKey, "" when the key is absent. oRequest is the project's Request in
    ''' standalone mode or the host's request object, so it is read late-bound.
    ''' </summary>
    Public Function hsForm(ByVal oRequest As Object, ByVal sKey As String) As String
        Try
            ' A host object may give Nothing for a missing key; the concatenation turns it into "".
            Return CStr(oRequest.Form(sKey) & "")
        Catch ex As Exception
            hsWritelogEx("dalraTo", "hsForm " & sKey, ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Query string value of sKey, "" when the key is absent. Read late-bound like hsForm.
    ''' </summary>
    Public Function hsQueryString(ByVal oRequest As Object, ByVal sKey As String) As String
        Try
            Return CStr(oRequest.QueryString(sKey) & "")
        Catch ex As Exception
            hsWritelogEx("dalraTo", "hsQueryString " & sKey, ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Shows the water tank on status device 62. The status is ON while the tank can supply
    ''' watering (RealTime reads it back with isOn), the value is the level itself, unscaled, as
    ''' InitHW2 reads it back at start, and the string shows the level and its share of the full
    ''' level. Like FormatPumpFert, any change is sent over xAP and saved.
    ''' </summary>
    Public Sub FormatWaterTank(ByVal bTankState As Boolean, ByVal nLevel As Single, ByVal iLevel As Integer)
        Try
            Dim sCode As String = rtsHouseCode & CStr(62)
            Dim sOnOff As String
            Dim sUnits As String
            Dim sCurrentString As String
            Dim bChanged As Boolean = False
            Dim bStatusChanged As Boolean = False

            If bTankState Then
                sOnOff = "ON"
            Else
                sOnOff = "OFF"
            End If
            ' The metric rain setting also switches the tank units, as on the Master page.
            If rtbMetricRain Then
                sUnits = "&nbsp;ltr"
            Else
                sUnits = "&nbsp;gal"
            End If

            Using sSB As New FastString
                With sSB
                    .Add("<table><td>")
                    .Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='")
                    .Add(Val(GlobalData.iconPixels) + 2)
                    .Add("'>")
                    .Add("<img alt='")
                    .Add(Trim(rtsStatusDevices(62)))
                    .Add(" ")
                    .Add(sOnOff)
                    ' A tank too low to water shows the same "no" icon as an active inhibit.
                    If bTankState Then
                        .Add("' src='/dalraTo/Images/Sensors/Flow")
                    Else
                        .Add("' src='/dalraTo/Images/no")
                    End If
                    .Add(GlobalData.iconSize)
                    .Add(iLevel)
                    .Add(sUnits)
                    .Add("&nbsp;(")
                    .Add(Math.Round(nLevel * 100))
                    .Add("%)")
                    .Add("</font></td></table>")
                    sCurrentString = .Value
                    .Dispose()
                End With
            End Using

            If hs.DeviceString(sCode) <> sCurrentString Then
                bChanged = True
                hs.SetDeviceString(sCode, sCurrentString)
            End If
            If hs.DeviceStatus(sCode) <> OnOffToStatus(sOnOff) Then
                bChanged = True
                bStatusChanged = True
                hs.SetDeviceStatus(sCode, OnOffToStatus(sOnOff))
            End If
            If hs.DeviceValue(sCode) <> iLevel Then
                bChanged = True
                hs.SetDeviceValue(sCode, iLevel)
            End If
            If bChanged Then
                SendXapBSC(sCode, bStatusChanged)
                SaveDeviceToDB(sCode)
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "FormatWaterTank", ex.Message)
        End Try
    End Sub

End Module
