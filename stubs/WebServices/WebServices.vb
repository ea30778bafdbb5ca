'*****************************************************************************************************
' WebServices
'
' Stand-in for the outside web servers the controller calls:
' WeatherBug AWS station feed and zip RSS feed, Weather Underground station XML and forecast JSON,
' the NWS NDFD forecast, AccuWeather forecastfox, the EPA hourly UV index, the zip setup service,
' the station finder, the update check, the registration server (which always refuses) and a
' WeatherHawk station (get_public_tbl.cgi). It is a small HTTP/1.0 server on 127.0.0.1 that also
' works as the HTTP proxy the framework's web client uses when http_proxy points at it: a proxied
' request names the whole URL ("GET http://host/path?query"), and the answer is chosen by host and
' path. Every answer is computed from the weather file given to it (key=value lines, read again on
' each request), in the format the controller's parser for that server reads.
'
'   mono WebServices.exe [port] [weather file]      (defaults: 8118 and weather.txt beside the exe)
'*****************************************************************************************************
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class WebServicesServer
    Private ReadOnly sDataFile As String
    Private ReadOnly oListener As TcpListener
    Private oThread As Thread
    Private bStopping As Boolean
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>Listens on 127.0.0.1:iPort (0 picks a free port); answers from sDataFile.</summary>
    Public Sub New(ByVal iPort As Integer, ByVal sWeatherFile As String)
        sDataFile = sWeatherFile
        oListener = New TcpListener(IPAddress.Loopback, iPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        oListener.Start()
        oThread = New Thread(AddressOf AcceptLoop)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        bStopping = True
        oListener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Do While Not bStopping
            Try
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                Dim oWorker As New Thread(AddressOf Serve)
                oWorker.IsBackground = True
                oWorker.Start(oClient)
            Catch ex As Exception
                If bStopping Then Exit Do
            End Try
        Loop
    End Sub

    Private Sub Serve(ByVal oState As Object)
        Using oClient As TcpClient = CType(oState, TcpClient)
            Try
                Dim oStream As NetworkStream = oClient.GetStream()
                Dim oReader As New StreamReader(oStream, Encoding.ASCII)
                Dim sRequestLine As String = oReader.ReadLine()
                If sRequestLine Is Nothing Then Exit Sub
                Dim sHost As String = ""
                Dim sHeader As String = oReader.ReadLine()
                Do While sHeader IsNot Nothing AndAlso sHeader <> ""
                    If sHeader.ToLower.StartsWith("host:") Then sHost = sHeader.Substring(5).Trim
                    sHeader = oReader.ReadLine()
                Loop
                Dim aParts() As String = sRequestLine.Split(" "c)
                Dim iStatus As Integer = 200
                Dim sBody As String
                ' Only GET is answered here, and any other method gets 405, including HEAD; real
                ' web servers also answer HEAD, with the headers a GET would get and no body.
                If aParts.Length < 2 OrElse aParts(0) <> "GET" Then
                    iStatus = 405
                    sBody = "only GET"
                Else
                    ' A proxied request names the whole URL; a direct one names the path and
                    ' gives the host in its Host header.
                    Dim sTarget As String = aParts(1)
                    If Not sTarget.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then sTarget = "http://" & sHost & sTarget
                    sBody = Answer(New Uri(sTarget))
                    If sBody Is Nothing Then
                        iStatus = 404
                        sBody = "no such page here"
                    End If
                End If
                Dim aBody() As Byte = Encoding.ASCII.GetBytes(sBody)
                Dim aHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.0 " & iStatus & If(iStatus = 200, " OK", " Error") & vbCrLf &
                    "Content-Type: text/plain" & vbCrLf & "Content-Length: " & aBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                oStream.Write(aHead, 0, aHead.Length)
                oStream.Write(aBody, 0, aBody.Length)
                oStream.Flush()
            Catch ex As Exception
                Console.Error.WriteLine("WebServices: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>The answer for one URL, or Nothing when no server here has that page.</summary>
    Public Function Answer(ByVal oUri As Uri) As String
        Dim d As Dictionary(Of String, String) = ReadData()
        Dim q As Dictionary(Of String, String) = Query(oUri.Query)
        Dim sHost As String = oUri.Host.ToLower
        Dim sPath As String = oUri.AbsolutePath
        Console.WriteLine("WebServices: " & oUri.ToString)

        If sPath.EndsWith("/get_public_tbl.cgi", StringComparison.OrdinalIgnoreCase) Then Return WeatherHawk(d)
        Select Case sHost
            Case "wisapidata.weatherbug.com"
                If sPath = "/WxDataISAPI/WxDataISAPI.dll" Then Return AWSStation(d, Value(q, "StationID"))
            Case "feeds.weatherbug.com"
                If sPath = "/rss.aspx" Then Return AWSZip(d, Value(q, "zipcode"))
            Case "www.wunderground.com"
                If sPath = "/weatherstation/WXCurrentObXML.asp" Then Return WUStation(d, Value(q, "ID"))
            Case "api.wunderground.com"
                ' /api/<key>/conditions/forecast7day/q/<place>.json
                Dim a() As String = sPath.Split("/"c)
                ' Here any non-empty key in the second path segment is accepted, while the real
                ' Weather Underground API checks the key and answers an unknown one with an error
                ' response instead of data.
                If a.Length = 7 AndAlso a(1) = "api" AndAlso a(2) <> "" AndAlso a(3) = "conditions" AndAlso a(4) = "forecast7day" AndAlso a(5) = "q" Then Return WUForecast(d, a(6).Replace(".json", ""))
            Case "www.weather.gov"
                If sPath = "/forecasts/xml/SOAP_server/ndfdSOAPclientByDay.php" Then Return NWS(d, Value(q, "startDate"))
            Case "forecastfox.accuweather.com"
                If sPath = "/adcbin/forecastfox/weather_data.asp" Then Return AccuWeather(d, Value(q, "location"))
            Case "iaspub.epa.gov"
                ' /enviro/efservice/getEnvirofactsUVHOURLY/ZIP/<zip>/CSV
                Dim a() As String = sPath.Split("/"c)
                If a.Length = 7 AndAlso a(3) = "getEnvirofactsUVHOURLY" AndAlso a(4) = "ZIP" AndAlso a(6) = "CSV" Then Return EPA(d, a(5))
            Case "irrigation-data.example"
                If sPath = "/dalraTo_setup.asp" Then Return ZipSetup(d, Value(q, "zip"))
            Case "www.instaweather.com"
                If sPath = "/KNBC/default.asp" Then Return StationFinder(d, Value(q, "zip_code"))
            Case "updates.example"
                If sPath = "/Version_V215.asp" Then Return "<HTML><b>" & Value(d, "Version") & "</b></HTML>"
            Case "registration.example"
                ' The registration server never accepts a key here.
                If sPath = "/Register.asp" Then Return "<HTML>Registration refused: serial number " & Value(q, "SerialNumber") & " is not registered</HTML>"
        End Select
        Return Nothing
    End Function

    '--------------------------------------------------------------------------------------------
    ' Weather file
    '--------------------------------------------------------------------------------------------
    Private Function ReadData() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If File.Exists(sDataFile) Then
            For Each sLine As String In File.ReadAllLines(sDataFile)
                Dim i As Integer = sLine.IndexOf("="c)
                If i > 0 AndAlso Not sLine.TrimStart.StartsWith("#") Then d(sLine.Substring(0, i).Trim) = sLine.Substring(i + 1).Trim
            Next
        End If
        Return d
    End Function

    Private Shared Function Query(ByVal sQuery As String) As Dictionary(Of String, String)
        Dim q As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each sPair As String In sQuery.TrimStart("?"c).Split("&"c)
            Dim i As Integer = sPair.IndexOf("="c)
            If i > 0 Then q(Uri.UnescapeDataString(sPair.Substring(0, i))) = Uri.UnescapeDataString(sPair.Substring(i + 1).Replace("+", " "))
        Next
        Return q
    End Function

    Private Shared Function Value(ByVal d As Dictionary(Of String, String), ByVal sKey As String) As String
        Dim s As String = Nothing
        If d.TryGetValue(sKey, s) Then Return s
        Return ""
    End Function

    Private Shared Function Num(ByVal d As Dictionary(Of String, String), ByVal sKey As String) As Double
        Dim n As Double
        Double.TryParse(Value(d, sKey), NumberStyles.Float, Inv, n)
        Return n
    End Function

    ''' <summary>The five day values of a comma list; missing days repeat the last one.</summary>
    Private Shared Function Days(ByVal d As Dictionary(Of String, String), ByVal sKey As String) As String()
        Dim a() As String = Value(d, sKey).Split(","c)
        Dim r(4) As String
        For i As Integer = 0 To 4
            r(i) = a(Math.Min(i, a.Length - 1)).Trim
        Next
        Return r
    End Function

    Private Shared Function F(ByVal n As Double, Optional ByVal sFormat As String = "0.##") As String
        Return n.ToString(sFormat, Inv)
    End Function

    Private Shared Function ToC(ByVal nF As Double) As Double
        Return (nF - 32) / 1.8
    End Function

    '--------------------------------------------------------------------------------------------
    ' Current weather
    '--------------------------------------------------------------------------------------------
    ''' <summary>WeatherBug GetJavaData: one value a line (LF); 2 temp F, 4 wind mph, 7 rain today in, 10 RH.</summary>
    Private Function AWSStation(ByVal d As Dictionary(Of String, String), ByVal sStation As String) As String
        Dim a(24) As String
        For i As Integer = 0 To a.Length - 1
            a(i) = "0"
        Next
        a(0) = Now.ToString("h:mm tt", Inv)
        a(1) = Now.ToString("M/d/yyyy", Inv)
        a(2) = F(Num(d, "TemperatureF"), "0")
        a(3) = "F"
        a(4) = F(Num(d, "WindMph"), "0")
        a(5) = "N"
        a(7) = F(Num(d, "RainTodayIn"))
        a(10) = F(Num(d, "Humidity"), "0")
        a(11) = sStation
        Return String.Join(vbLf, a) & vbLf
    End Function

    ''' <summary>WeatherBug current-conditions RSS for a zip code ("Temperature: 72 F" text).</summary>
    Private Function AWSZip(ByVal d As Dictionary(Of String, String), ByVal sZip As String) As String
        Return "<?xml version=""1.0""?><rss version=""2.0""><channel><title>Conditions for " & sZip & "</title>" &
            "<lastBuildDate>" & Now.ToUniversalTime.ToString("ddd, dd MMM yyyy HH:mm:ss", Inv) & " GMT</lastBuildDate><item><description>" &
            "Temperature: " & F(Num(d, "TemperatureF"), "0") & " F <br/> Humidity: " & F(Num(d, "Humidity"), "0") & " % <br/> " &
            "Wind Speed: " & F(Num(d, "WindMph"), "0") & " mph <br/> Rain Today: " & F(Num(d, "RainTodayIn"), "0.00") & " in <br/>" &
            "</description></item></channel></rss>"
    End Function

    ''' <summary>Weather Underground personal station current observation XML.</summary>
    Private Function WUStation(ByVal d As Dictionary(Of String, String), ByVal sStation As String) As String
        Return "<?xml version=""1.0""?>" & vbLf & "<current_observation>" & vbLf &
            "<station_id>" & sStation & "</station_id>" & vbLf &
            "<observation_time>Last Updated on " & Now.ToString("MMMM d, h:mm tt", Inv) & "</observation_time>" & vbLf &
            "<temp_f>" & F(Num(d, "TemperatureF"), "0.0") & "</temp_f>" & vbLf &
            "<temp_c>" & F(ToC(Num(d, "TemperatureF")), "0.0") & "</temp_c>" & vbLf &
            "<relative_humidity>" & F(Num(d, "Humidity"), "0") & "</relative_humidity>" & vbLf &
            "<wind_mph>" & F(Num(d, "WindMph"), "0.0") & "</wind_mph>" & vbLf &
            "<solar_radiation>" & F(Num(d, "SolarWm2"), "0") & "</solar_radiation>" & vbLf &
            "<UV>" & F(Num(d, "UV"), "0") & "</UV>" & vbLf &
            "<precip_today_in>" & F(Num(d, "RainTodayIn"), "0.00") & "</precip_today_in>" & vbLf &
            "<precip_today_metric>" & F(Num(d, "RainTodayIn") * 25.4, "0.0") & "</precip_today_metric>" & vbLf &
            "</current_observation>" & vbLf
    End Function

    ''' <summary>WeatherHawk public table: 49 comma fields (35 W/m2, 36 temp, 37 RH, 39 wind, 41 rain total, 42 ET; units 12, 15, 17, 18).</summary>
    Private Function WeatherHawk(ByVal d As Dictionary(Of String, String)) As String
        Dim a(48) As String
        For i As Integer = 0 To a.Length - 1
            a(i) = "0"
        Next
        a(0) = "WeatherHawk"
        a(1) = Now.ToString("yyyy-MM-dd", Inv)
        a(2) = Now.ToString("HH:mm:ss", Inv)
        a(12) = "Deg F"
        a(15) = "mph"
        a(17) = "in"
        a(18) = "in"
        a(35) = F(Num(d, "SolarWm2"), "0")
        a(36) = F(Num(d, "TemperatureF"), "0.0")
        a(37) = F(Num(d, "Humidity"), "0")
        a(39) = F(Num(d, "WindMph"), "0.0")
        a(41) = F(Num(d, "RainTotalIn"), "0.00")
        a(42) = F(Num(d, "ETTodayIn"), "0.00")
        Return String.Join(",", a)
    End Function

    '--------------------------------------------------------------------------------------------
    ' Forecasts
    '--------------------------------------------------------------------------------------------
    ''' <summary>NWS NDFD 24-hourly DWML: five days of max/min F, 12-hourly PoP pairs, icon links.</summary>
    Private Function NWS(ByVal d As Dictionary(Of String, String), ByVal sStartDate As String) As String
        Dim aHigh() As String = Days(d, "HighF"), aLow() As String = Days(d, "LowF")
        Dim aPop() As String = Days(d, "PopPercent"), aCond() As String = Days(d, "Conditions")
        Dim sb As New StringBuilder
        sb.Append("<?xml version=""1.0""?><dwml version=""1.0""><head><product concise-name=""tabular-digital"" operational-mode=""official"">")
        sb.Append("<title>NOAA's National Weather Service Forecast by 24 Hour Period</title>")
        sb.Append("<creation-date refresh-frequency=""PT1H"">" & Now.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss", Inv) & "Z</creation-date></product></head>")
        sb.Append("<data><time-layout time-coordinate=""local""><layout-key>k-p24h-n5-1</layout-key><start-valid-time>" & sStartDate & "</start-valid-time></time-layout>")
        sb.Append("<parameters applicable-location=""point1"">")
        sb.Append("<temperature type=""maximum"" units=""Fahrenheit"" time-layout=""k-p24h-n5-1""><name>Daily Maximum Temperature</name>")
        For i As Integer = 0 To 4 : sb.Append("<value>" & aHigh(i) & "</value>") : Next
        sb.Append("</temperature><temperature type=""minimum"" units=""Fahrenheit"" time-layout=""k-p24h-n5-2""><name>Daily Minimum Temperature</name>")
        For i As Integer = 0 To 4 : sb.Append("<value>" & aLow(i) & "</value>") : Next
        sb.Append("</temperature><probability-of-precipitation type=""12 hour"" units=""percent"" time-layout=""k-p12h-n10-3""><name>12 Hourly Probability of Precipitation</name>")
        ' The day's chance by day, half of it overnight.
        For i As Integer = 0 To 4
            Dim n As Integer = CInt(Val(aPop(i)))
            sb.Append("<value>" & n & "</value><value>" & (n \ 2) & "</value>")
        Next
        sb.Append("</probability-of-precipitation><conditions-icon type=""forecast-NWS"" time-layout=""k-p24h-n5-1""><name>Conditions Icons</name>")
        For i As Integer = 0 To 4 : sb.Append("<icon-link>http://www.nws.noaa.gov/weather/images/fcicons/" & NWSIcon(aCond(i), aPop(i)) & ".jpg</icon-link>") : Next
        sb.Append("</conditions-icon></parameters></data></dwml>")
        Return sb.ToString
    End Function

    Private Shared Function NWSIcon(ByVal sCondition As String, ByVal sPop As String) As String
        Dim sPercent As String = CStr(CInt(Val(sPop)) \ 10 * 10)
        Select Case sCondition.ToLower
            Case "sunny", "clear" : Return "skc"
            Case "partlycloudy", "partlysunny" : Return "sct"
            Case "mostlycloudy" : Return "bkn"
            Case "cloudy" : Return "ovc"
            Case "rain" : Return "ra" & sPercent
            Case "chancerain" : Return "shra" & sPercent
            Case "tstorms", "chancetstorms" : Return "tsra" & sPercent
            Case "snow", "chancesnow", "flurries" : Return "sn" & sPercent
            Case "fog" : Return "fg"
            Case "hazy" : Return "hz"
            Case Else : Return "na"
        End Select
    End Function

    ''' <summary>Weather Underground API conditions + forecast7day JSON (flat, as its text search reads).</summary>
    Private Function WUForecast(ByVal d As Dictionary(Of String, String), ByVal sPlace As String) As String
        Dim aHigh() As String = Days(d, "HighF"), aLow() As String = Days(d, "LowF")
        Dim aPop() As String = Days(d, "PopPercent"), aCond() As String = Days(d, "Conditions")
        Dim dNow As Date = Now
        Dim sb As New StringBuilder
        sb.Append("{""response"":{""version"":""0.1""},""current_observation"":{""display_location"":{""full"":""" & sPlace & """},")
        sb.Append("""observation_time"":""Last Updated on " & dNow.ToString("MMMM d, h:mm tt", Inv) & """,")
        sb.Append("""observation_time_rfc822"":""" & dNow.ToString("ddd, dd MMM yyyy HH:mm:ss", Inv) & " " & dNow.ToString("zzz", Inv).Replace(":", "") & """,")
        sb.Append("""observation_epoch"":""" & CLng((dNow.ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds) & """,")
        sb.Append("""temp_f"":" & F(Num(d, "TemperatureF"), "0.0") & ",""temp_c"":" & F(ToC(Num(d, "TemperatureF")), "0.0") & ",")
        sb.Append("""relative_humidity"":""" & F(Num(d, "Humidity"), "0") & "%"",""wind_mph"":" & F(Num(d, "WindMph"), "0.0") & ",")
        sb.Append("""UV"":""" & F(Num(d, "UV"), "0") & """,""icon"":""" & aCond(0) & """,""icon_url"":""http://icons.wxug.com/i/c/k/" & aCond(0) & ".gif""},")
        sb.Append("""forecast"":{""simpleforecast"":{""forecastday"":[")
        For i As Integer = 0 To 4
            Dim dDay As Date = dNow.Date.AddDays(i)
            If i > 0 Then sb.Append(",")
            sb.Append("{""date"":{""epoch"":""" & CLng((dDay.ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds) & """,""day"":" & dDay.Day & ",""month"":" & dDay.Month & ",""year"":" & dDay.Year & ",""weekday"":""" & dDay.ToString("dddd", Inv) & """},")
            sb.Append("""period"":" & (i + 1) & ",""high"":{""fahrenheit"":""" & aHigh(i) & """,""celsius"":""" & F(ToC(Val(aHigh(i))), "0") & """},")
            sb.Append("""low"":{""fahrenheit"":""" & aLow(i) & """,""celsius"":""" & F(ToC(Val(aLow(i))), "0") & """},")
            sb.Append("""icon"":""" & aCond(i) & """,""pop"":" & CInt(Val(aPop(i))) & "}")
        Next
        sb.Append("]}}}")
        Return sb.ToString
    End Function

    ''' <summary>AccuWeather forecastfox XML in F, MPH and IN, whatever metric= asks: the program
    ''' reads the units block, and these are the units it converts right for every field (it takes
    ''' a speed other than m/s as mph and rain other than cm as inches).</summary>
    Private Function AccuWeather(ByVal d As Dictionary(Of String, String), ByVal sLocation As String) As String
        Dim aHigh() As String = Days(d, "HighF"), aLow() As String = Days(d, "LowF")
        Dim aPop() As String = Days(d, "PopPercent"), aCond() As String = Days(d, "Conditions")
        Dim sb As New StringBuilder
        sb.Append("<?xml version=""1.0""?><adc_database><units>")
        sb.Append("<temp>F</temp><dist>MI</dist><speed>MPH</speed><pres>IN</pres><prec>IN</prec>")
        sb.Append("</units><local><city>" & sLocation & "</city><time>" & Now.ToString("HH:mm", Inv) & "</time><gmtdiff>" & F(TimeZoneInfo.Local.GetUtcOffset(Now).TotalHours) & "</gmtdiff></local>")
        sb.Append("<currentconditions daylight=""True""><temperature>" & F(Num(d, "TemperatureF"), "0") & "</temperature>")
        sb.Append("<humidity>" & F(Num(d, "Humidity"), "0") & "%</humidity><weathericon>" & AccuIcon(aCond(0)) & "</weathericon>")
        sb.Append("<windspeed>" & F(Num(d, "WindMph"), "0") & "</windspeed>")
        sb.Append("<precip>" & F(Num(d, "RainTodayIn")) & "</precip>")
        sb.Append("<uvindex index=""" & F(Num(d, "UV"), "0") & """>UV</uvindex></currentconditions><forecast>")
        For i As Integer = 0 To 4
            sb.Append("<day number=""" & (i + 1) & """><obsdate>" & Now.Date.AddDays(i).ToString("M/d/yyyy", Inv) & "</obsdate>")
            sb.Append("<daytime><weathericon>" & AccuIcon(aCond(i)) & "</weathericon><hightemperature>" & F(Val(aHigh(i)), "0") & "</hightemperature>")
            sb.Append("<precipamount>" & PopAmount(aPop(i)) & "</precipamount></daytime>")
            sb.Append("<nighttime><weathericon>" & AccuIcon(aCond(i)) & "</weathericon><lowtemperature>" & F(Val(aLow(i)), "0") & "</lowtemperature>")
            sb.Append("<precipamount>0</precipamount></nighttime></day>")
        Next
        sb.Append("</forecast></adc_database>")
        Return sb.ToString
    End Function

    ''' <summary>An amount for the chance of rain: a 100% chance is a quarter inch.</summary>
    Private Shared Function PopAmount(ByVal sPop As String) As String
        Return F(Val(sPop) / 400, "0.00")
    End Function

    Private Shared Function AccuIcon(ByVal sCondition As String) As String
        Select Case sCondition.ToLower
            Case "sunny" : Return "01"
            Case "partlysunny", "partlycloudy" : Return "03"
            Case "mostlycloudy" : Return "06"
            Case "cloudy" : Return "07"
            Case "fog" : Return "11"
            Case "chancerain" : Return "12"
            Case "tstorms", "chancetstorms" : Return "15"
            Case "rain" : Return "18"
            Case "flurries", "chancesnow" : Return "19"
            Case "snow" : Return "22"
            Case "sleet" : Return "24"
            Case "clear" : Return "33"
            Case "hazy" : Return "05"
            Case Else : Return "00"
        End Select
    End Function

    '--------------------------------------------------------------------------------------------
    ' EPA UV, zip setup, station finder
    '--------------------------------------------------------------------------------------------
    ''' <summary>
    ''' EPA hourly UV CSV for today: UVHourly gives the 24 hourly values; without it the day's UV
    ''' peaks at 13:00 and is 0 before 6 and after 20.
    ''' </summary>
    Private Function EPA(ByVal d As Dictionary(Of String, String), ByVal sZip As String) As String
        Dim aHourly() As String = Value(d, "UVHourly").Split(","c)
        Dim sb As New StringBuilder("SEQUENCE,ZIP,DATE_TIME,UV_VALUE" & vbLf)
        For iHour As Integer = 0 To 23
            Dim nUV As Double = Num(d, "UV") * Math.Max(0, Math.Sin(Math.PI * (iHour - 6) / 14))
            If aHourly.Length = 24 Then nUV = Val(aHourly(iHour))
            sb.Append((iHour + 1) & "," & sZip & "," & Now.Date.AddHours(iHour).ToString("MMM/dd/yyyy hh tt", Inv).ToUpper & "," & F(Math.Round(nUV), "0") & vbLf)
        Next
        Return sb.ToString
    End Function

    ''' <summary>Zip setup: stations, latitude, longitude (west positive) and the 12 monthly ET values.</summary>
    Private Function ZipSetup(ByVal d As Dictionary(Of String, String), ByVal sZip As String) As String
        Dim sb As New StringBuilder("<HTML>")
        Dim i As Integer = 0
        ' SetupStations, when given, replaces Stations here (empty: the setup names no station).
        For Each sStation As String In If(d.ContainsKey("SetupStations"), Value(d, "SetupStations"), Value(d, "Stations")).Split(","c)
            If sStation.Contains(";") Then
                i += 1
                sb.Append("Station" & i & "=" & sStation.Trim & "|")
            End If
        Next
        sb.Append("Latitude=" & Value(d, "Latitude") & "|Longitude=" & Value(d, "Longitude") & "|Evap=" & Value(d, "Evap") & "</HTML>")
        Return sb.ToString
    End Function

    ''' <summary>Station finder page: one link per station, "...&amp;id=ID">Name&lt;/a>".</summary>
    Private Function StationFinder(ByVal d As Dictionary(Of String, String), ByVal sZip As String) As String
        Dim sb As New StringBuilder("<html><body><p>The closest sites to the center of " & sZip & " are:</p>")
        For Each sStation As String In Value(d, "Stations").Split(","c)
            Dim a() As String = sStation.Split(";"c)
            If a.Length = 2 Then sb.Append("<a href=""/KNBC/station.asp?zip=" & sZip & "&id=" & a(0).Trim & """>" & a(1).Trim & "</a><br>")
        Next
        sb.Append("</body></html>")
        Return sb.ToString
    End Function
End Class

Module WebServices
    Sub Main(ByVal args() As String)
        Dim iPort As Integer = 8118
        Dim sFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "weather.txt")
        If args.Length > 0 Then iPort = CInt(args(0))
        If args.Length > 1 Then sFile = args(1)
        Dim oServer As New WebServicesServer(iPort, sFile)
        oServer.Start()
        Console.WriteLine("WebServices: answering on 127.0.0.1:" & oServer.Port & " from " & sFile & " (set http_proxy=http://127.0.0.1:" & oServer.Port & ")")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
