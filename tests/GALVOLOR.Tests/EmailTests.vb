Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The Other page's e-mails go out through the SMTP server named in dalraTo.ini. Each
''' test starts Debian's msmtpd (package msmtp-mta, installed by .ci/run) on a free loopback port;
''' msmtpd pipes every message it accepts into a file of its own in a temp folder, read here.
''' The settings are saved the way the Other page saves them (hs.SaveIniSetting, the password
''' through CryptVBS) and taken up the way its save does (ASPInit.ASPIniSync).
''' </summary>
<Collection("Program")>
Public Class EmailTests
    Implements IDisposable

    ''' <summary>
    ''' The shared program fixture; the constructor presses its Trial button so that the Other
    ''' page's mail handlers run past the licence gate.
    ''' </summary>
    Private ReadOnly oProgram As ProgramFixture
    ''' <summary>
    ''' The folder name carries a GUID, and xunit builds a new instance for each test, so each
    ''' test's mail lands in its own folder and OnlyMail sees only that test's messages.
    ''' </summary>
    Private ReadOnly sMailFolder As String = Path.Combine(Path.GetTempPath(), "dalraTo-mail-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Set by UseServer and killed in Dispose if it is still running.
    ''' </summary>
    Private oServer As Process

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
        ' StartTrial does nothing once the trial button has been pressed, so it is cheap to call
        ' in every test.
        oProgram.StartTrial()
        Directory.CreateDirectory(sMailFolder)
    End Sub

    <Fact>
    Public Sub TestEmailArrivesWithSenderRecipientAndSubject()
        UseServer("")
        oProgram.Post("/other", New NameValueCollection From {{"clientinput", "yes"}, {"complete", "yes"}, {"TestEmail", "Send a Test Email"}, {"EmailAddress", "owner@garden.test"}})
        Dim sMail As String = OnlyMail()
        Assert.Contains("From: owner@garden.test", sMail)
        Assert.Contains("To: owner@garden.test", sMail)
        Assert.Contains("Subject: dalraTo Email Test", sMail)
    End Sub

    <Fact>
    Public Sub DebugFileEmailCarriesZippedLogIniAndTrace()
        UseServer("")
        ' A unique debug file name keeps the expected attachment name apart from any other debug
        ' file already in the debug folder.
        Dim sDebug As String = "dalraTo_GeneralDebug" & Guid.NewGuid().ToString("N") & ".txt"
        File.WriteAllText(Path.Combine(GALVOLOR.RTData.rtsDebugFolder, sDebug), "debug line for the upload")
        oProgram.Post("/other", New NameValueCollection From {{"email", sDebug}})
        Dim sMail As String = OnlyMail()
        Assert.Contains("Subject: dalraTo Data Upload", sMail)
        Assert.Contains("name=dalraTo.ini", sMail)
        Assert.Contains("name=StartupTrace.txt", sMail)
        ' The upload is expected to carry the debug file gzipped under the same name with .gz in
        ' place of .txt.
        Dim sZip As String = sDebug.Replace(".txt", ".gz")
        Assert.Equal("debug line for the upload", Gunzip(AttachmentBytes(sMail, sZip)))
    End Sub

    <Fact>
    Public Sub AuthenticatedServerAcceptsTheConfiguredLogin()
        ' msmtpd's --auth takes a user name and a command whose output is the password, so echo
        ' gives the login hose-pipe.
        UseServer("gardener,echo hose-pipe")
        ' UseServer has just saved AuthRequired empty, so these writes must come after it; the
        ' password is stored through CryptVBS with the "Email" key, as the page stores it.
        GALVOLOR.GlobalData.hs.SaveIniSetting("Homeseer Devices", "AuthRequired", "on", "dalraTo.ini")
        GALVOLOR.GlobalData.hs.SaveIniSetting("Homeseer Devices", "UserName", "gardener", "dalraTo.ini")
        GALVOLOR.GlobalData.hs.SaveIniSetting("Homeseer Devices", "Password", GALVOLOR.Common.CryptVBS("hose-pipe", "Email"), "dalraTo.ini")
        Reload()
        oProgram.Post("/other", New NameValueCollection From {{"clientinput", "yes"}, {"complete", "yes"}, {"TestEmail", "Send a Test Email"}, {"EmailAddress", "owner@garden.test"}})
        Assert.Contains("Subject: dalraTo Email Test", OnlyMail())
    End Sub

    ''' <summary>Starts msmtpd (sAuth = "user,password command" to require a login) and points dalraTo.ini at it.</summary>
    Private Sub UseServer(ByVal sAuth As String)
        ' Binding to port 0 makes the OS pick a free loopback port; the listener is stopped at
        ' once so msmtpd can take that port.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        ' msmtpd pipes each message into this shell command: $$ is the PID of that shell, so each
        ' message gets its own .eml file, and the closing true makes the command exit with status
        ' zero.
        Dim sArgs As String = "--interface=127.0.0.1 --port=" & iPort & " ""--command=cat > " & sMailFolder & "/$$.eml; true"""
        If sAuth <> "" Then sArgs &= " ""--auth=" & sAuth & """"
        oServer = Process.Start(New ProcessStartInfo("msmtpd", sArgs) With {.UseShellExecute = False})
        ' The loop probes for the listener up to 50 times at 100 ms intervals, about 5 s; if it
        ' never answers, the loop ends without error and the test fails at OnlyMail.
        For i As Integer = 1 To 50
            Try
                Using oProbe As New System.Net.Sockets.TcpClient("127.0.0.1", iPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        With GALVOLOR.GlobalData.hs
            .SaveIniSetting("Homeseer Devices", "SMTPServer", "127.0.0.1", "dalraTo.ini")
            .SaveIniSetting("Homeseer Devices", "SMTPPort", CStr(iPort), "dalraTo.ini")
            .SaveIniSetting("Homeseer Devices", "EmailAddress", "owner@garden.test", "dalraTo.ini")
            ' AuthRequired and SSLRequired are cleared so that settings left by another test do
            ' not reach this one.
            .SaveIniSetting("Homeseer Devices", "AuthRequired", "", "dalraTo.ini")
            .SaveIniSetting("Homeseer Devices", "SSLRequired", "", "dalraTo.ini")
        End With
        Reload()
    End Sub

    Private Sub Reload()
        ' The ini cache is flushed before ASPIniSync takes the settings up into the running
        ' program.
        GALVOLOR.GlobalData.hs.FlushIniCache()
        GALVOLOR.ASPInit.ASPIniSync()
    End Sub

    Private Function OnlyMail() As String
        Dim sFiles() As String = Directory.GetFiles(sMailFolder)
        ' Exactly one file must exist: no mail, or more than one, fails the test here.
        Assert.Single(sFiles)
        Return File.ReadAllText(sFiles(0))
    End Function

    ''' <summary>The base64 body of the MIME part named sName (msmtpd hands the message on with LF line ends).</summary>
    Private Shared Function AttachmentBytes(ByVal sMail As String, ByVal sName As String) As Byte()
        ' The search finds the part's name= header, then the blank line (two LFs) that ends its
        ' headers.
        Dim sPart As String = sMail.Substring(sMail.IndexOf("name=" & sName, StringComparison.Ordinal))
        sPart = sPart.Substring(sPart.IndexOf(vbLf & vbLf, StringComparison.Ordinal))
        ' Base64 never contains "-", so the first "--" is the next boundary; the text before it,
        ' trimmed of line ends, is decoded.
        Return Convert.FromBase64String(sPart.Substring(0, sPart.IndexOf("--", StringComparison.Ordinal)).Trim())
    End Function

    Private Shared Function Gunzip(ByVal aBytes() As Byte) As String
        Using oZip As New Compression.GZipStream(New MemoryStream(aBytes), Compression.CompressionMode.Decompress)
            Using oReader As New StreamReader(oZip)
                ' The StreamReader reads the decompressed bytes as UTF-8.
                Return oReader.ReadToEnd()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If oServer IsNot Nothing AndAlso Not oServer.HasExited Then oServer.Kill()
        ' A recursive delete also removes the .eml files that msmtpd wrote.
        Directory.Delete(sMailFolder, True)
    End Sub
End Class
