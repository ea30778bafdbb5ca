Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Specialized

''' <summary>
''' Starts the controller once for the whole run through the tray: the tray form loads (its
''' shipped dalraToTray.ini says Launch=0) and its Launch creates HSPI and calls VideoAsp,
''' RegisterCallback and InitIO, with a fresh data folder holding the shipped files as the
''' tray's folder. SQLite is the database and the web server listens on a free local port. The
''' tray's 30 s poll is stopped; tests poll through GetTrayData. The licence gate is left in
''' force: tests that need the engine press the Trial button.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Public ReadOnly DataPath As String
    Public ReadOnly Port As Integer
    ''' <summary>The dalraTo.ini the program starts with.</summary>
    Public ReadOnly StartIni As String
    Public ReadOnly Plugin As GALVOLOR.HSPI
    Public ReadOnly Tray As dalraTo.dalraToTraySetup
    Public ReadOnly OutsideServers As WebServices.WebServicesServer
    ''' <summary>/runlist as it answered right after the start, before any test could press Trial.</summary>
    Public ReadOnly UnlicensedRunList As String

    Public Sub New()
        DataPath = Path.Combine(Path.GetTempPath(), "dalraTo-test-" & Guid.NewGuid().ToString("N"))
        CopyTree(AppDomain.CurrentDomain.BaseDirectory, DataPath, {"Config", "HTML", "Bin"})
        Directory.CreateDirectory(Path.Combine(DataPath, "Config"))
        Port = FreePort()
        StartIni = "[Homeseer Devices]" & vbCrLf & "UseSQL=3" & vbCrLf & "Database=" & Path.Combine(DataPath, "Data", "dalraTo", "dalraTo.db") & vbCrLf & "ServerPort=" & Port & vbCrLf
        File.WriteAllText(Path.Combine(DataPath, "Config", "dalraTo.ini"), StartIni)
        ' The licence file lives beside GALVOLOR.dll (StartupPath): a trial key left there by an
        ' earlier run would not match the registry of this one, so each run starts unlicensed.
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", "dalraTo_License.ini"))
        ' As the README's start sets http_proxy: the program's downloads go to the stand-in for
        ' the outside web servers on this machine, never outside.
        OutsideServers = New WebServices.WebServicesServer(0, Path.Combine(DataPath, "weather.txt"))
        OutsideServers.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & OutsideServers.Port)
        Tray = New dalraTo.dalraToTraySetup()
        Tray.sMyPath = DataPath
        TrayMember("Form1_Load").Invoke(Tray, {Nothing, EventArgs.Empty})
        CType(TrayField("_HeartbeatTimer").GetValue(Tray), Timers.Timer).Stop()
        TrayField("sPort").SetValue(Tray, CStr(Port))
        Plugin = CType(TrayField("obj").GetValue(Tray), GALVOLOR.HSPI)
        UnlicensedRunList = GetPage("/runlist")
    End Sub

    ''' <summary>Presses the registration page's Trial button once (the program's own trial).</summary>
    Public Sub StartTrial()
        If GALVOLOR.RTData.rtbTrialButtonPressed Then Exit Sub
        Post("/registration", New NameValueCollection From {{"Trial", "1st 15 Day Trial"}})
    End Sub

    Public Function GetPage(ByVal sPath As String) As String
        Using oClient As New WebClient()
            Return oClient.DownloadString("http://localhost:" & Port & sPath)
        End Using
    End Function

    Public Function Post(ByVal sPath As String, ByVal colFields As NameValueCollection) As String
        Using oClient As New WebClient()
            Return Text.Encoding.UTF8.GetString(oClient.UploadValues("http://localhost:" & Port & sPath, colFields))
        End Using
    End Function

    Public Function Ini(ByVal sFile As String) As String
        GALVOLOR.GlobalData.hs.FlushIniCache()
        Return File.ReadAllText(Path.Combine(DataPath, "Config", sFile))
    End Function

    Public Shared Function TrayField(ByVal sName As String) As Reflection.FieldInfo
        Return GetType(dalraTo.dalraToTraySetup).GetField(sName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    End Function

    Public Shared Function TrayMember(ByVal sName As String) As Reflection.MethodInfo
        Return GetType(dalraTo.dalraToTraySetup).GetMethod(sName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    End Function

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Private Shared Sub CopyTree(ByVal sFrom As String, ByVal sTo As String, ByVal aFolders() As String)
        For Each sFolder As String In aFolders
            Dim sSource As String = Path.Combine(sFrom, sFolder)
            If Not Directory.Exists(sSource) Then Continue For
            For Each sFile As String In Directory.GetFiles(sSource, "*", SearchOption.AllDirectories)
                Dim sTarget As String = Path.Combine(sTo, sFile.Substring(sFrom.TrimEnd("/"c).Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
                File.Copy(sFile, sTarget, True)
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Plugin.ShutdownIO()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' As the README's start command does, puts the browser stand-in (stubs/Iexplore) on PATH, so the
    ''' registration page that an unlicensed start opens reaches it; BROWSER=true keeps the URL opener
    ''' it hands on to (xdg-open) from starting a real browser during the tests.
    ''' </summary>
    Shared Sub New()
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim sIexplore As String = Path.GetFullPath(Path.Combine(sBin, "..", "..", "..", "..", "..", "stubs", "Iexplore", "bin", Path.GetFileName(Path.GetDirectoryName(sBin)), Path.GetFileName(sBin)))
        Environment.SetEnvironmentVariable("PATH", sIexplore & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("BROWSER", "true")
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
