Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Convert
Imports System.Security
Imports System.Security.Principal

''' <summary>
''' Serves one HTTP request per instance as the callback for HttpListener.BeginGetContext; each
''' finished request starts a new listen, so the number of pending listens started by the server
''' stays constant while it runs.
''' </summary>
Public Class HttpWorker

    ''' <summary>
    ''' Ends the asynchronous accept, checks credentials, answers with a page, file or 401, then
    ''' queues a replacement listen. Exits at once if the server object is gone or shutting down, so
    ''' no replacement listen is queued and the pool drains during shutdown.
    ''' </summary>
    Public Sub Handle(ByVal ar As IAsyncResult)
        Try
            If RTData.oHTTPServer Is Nothing Then Exit Sub
            If RTData.oHTTPServer.ShuttingDown Then Exit Sub
            ' The listener arrives as the async state object that BeginGetContext was given, both
            ' in HTTPServer and in the re-arm below.
            Dim listener As HttpListener = ar.AsyncState
            Dim context As HttpListenerContext
            Dim iStep As Integer
            Try
                iStep = 300
                ' Throws HttpListenerException once the listener has been stopped or aborted; that
                ' case is only logged, and only when debug logging is on.
                context = listener.EndGetContext(ar)
                ' Authentication is decided here, per request, on top of whatever scheme the
                ' listener itself applied to the connection.
                If Authenticate(context) Then
                    ProcessURI(context)
                Else
                    ReturnUnauthorized(context)
                End If
            Catch ex As System.Net.HttpListenerException
                ' Only HttpListenerException is caught here; an exception of any other type goes
                ' to the outer handler, which logs it without reaching the re-arm block below.
                If RTData.rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "HTTPWorker ", ex.Message)
            End Try
            Try
                ' Shutdown is checked again because it may have begun while this request was being
                ' served.
                If Not RTData.oHTTPServer Is Nothing AndAlso Not RTData.oHTTPServer.ShuttingDown Then
                    Dim worker As HttpWorker = New HttpWorker
                    ' A fresh worker is used for every listen, so no state carries over between
                    ' requests.
                    listener.BeginGetContext(New AsyncCallback(AddressOf worker.Handle), listener)
                End If
            Catch ex As Exception
                Common.hsWritelogEx("dalraTo", "HTTPWorkerHandle", ex.Message)
            End Try
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "HTTPWorkerHandle", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the shared scheme selector would let this client in anonymously, or when
    ''' it supplied Basic credentials matching the configured login. The user name is compared
    ''' without regard to case and the password exactly.
    ''' </summary>
    Public Shared Function Authenticate(ByVal context As HttpListenerContext) As Boolean
        ' The scheme is tested as a bit flag, so any returned value that includes Anonymous passes
        ' without credentials.
        If (HTTPServer.AuthenticationSchemesForClient(context.Request) And AuthenticationSchemes.Anonymous) = AuthenticationSchemes.Anonymous Then
            Return True
        End If

        ' A client that was asked for Basic but sent no Authorization header has no User, so it is
        ' refused and receives the 401 challenge.
        If context.User Is Nothing Then
            Return False
        End If

        If context.User.Identity Is Nothing Then
            Return False
        End If

        ' Only Basic identities carry a password; any other identity type falls through to False.
        If TypeOf (context.User.Identity) Is HttpListenerBasicIdentity Then
            Dim identity As HttpListenerBasicIdentity = context.User.Identity
            If LCase(identity.Name) = LCase(gLoginUserName) And identity.Password = gLoginPassword Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Routes a request by its path: static files first by extension, then the licence gate, then
    ''' fixed path prefixes, then exact page names. Each page builder receives the parsed Request
    ''' and its HTML is written back through SendString.
    ''' </summary>
    Public Sub ProcessURI(ByVal Context As HttpListenerContext)
        Try
            Dim iStep As Integer
            iStep = 740
            Dim bCall As Boolean = True
            ' LocalPath excludes the query string, so routing ignores it; the query is read later
            ' by Request.GetRequest.
            Dim sSource As String = Context.Request.Url.LocalPath
            ' iStep values throughout only mark progress and are never logged or read.
            Dim oRequest As New Request(0)



            iStep = 760
            If bCall Then
                Dim sSource2, sBase7, sBase, sCall7 As String
                Dim iPos As Integer

                iStep = 370
                ' sSource2 uses the platform separator and is what file paths and page arguments
                ' come from, while the prefix tests below use the untouched sSource with forward
                ' slashes.
                sSource2 = Replace(sSource, "/", Slash)
                ' Paths shorter than four characters, such as "/" or "/ab", get an empty response
                ' because the four-character extension test below needs that many characters.
                If sSource2.Length < 4 Then
                    Context.Response.Close()
                    Exit Sub
                End If
                iStep = 380
                ' The last four characters lower-cased, e.g. "/img/logo.PNG" gives ".png"; for
                ' "/js/app.js" it gives "p.js", which the check below turns into ".js".
                sCall7 = sSource2.Substring(sSource2.Length - 4).ToLower
                ' sBase7 holds seven characters (enough for "/detail" or "/config") and sBase
                ' holds nine (enough for "/pictures", "/zonetime" or "/calendar"); shorter paths
                ' leave them empty so no prefix matches.
                If sSource2.Length > 6 Then
                    sBase7 = sSource.Substring(0, 7).ToLower
                    If sSource2.Length > 8 Then
                        iStep = 770
                        sBase = sSource.Substring(0, 9).ToLower
                    Else
                        sBase = ""
                    End If
                Else
                    sBase7 = ""
                    sBase = ""
                End If

                iStep = 420
                iStep = 430
                iStep = 440
                ' While initialization is active and the licence is verified, every request,
                ' including static files, receives a plain notice instead of content.
                If RTData.rtbInitializationActive And rtbHSLicenseVerified Then
                    SendString(Context, "dalraTo is initializing and cannot service request yet")
                    Exit Sub
                End If

                If InStr(sSource2, "interv") > 0 Then sCall7 = sCall7



                ' The query string and form data are parsed only after the short-path and
                ' initialization exits, so those responses never read the request body.
                oRequest.GetRequest(Context)
                iStep = 390
                ' Reduces any name ending in ".js" to ".js" so the text branch below can match a
                ' two-letter extension against a four-character value.
                If sCall7.Substring(sCall7.Length - 3) = ".js" Then
                    iStep = 400
                    sCall7 = ".js"
                    iStep = 410
                End If
                iStep = 780
                ' Extension tests come before the licence check, so images, scripts and style
                ' sheets are served even to unlicensed installs and can style the registration
                ' page.
                If sCall7 = ".gif" Or sCall7 = ".jpg" Or sCall7 = ".png" Or sCall7 = ".wmz" Or sCall7 = ".swf" Or sCall7 = ".ico" Then
                    iStep = 790
                    SendBinary(Context, FullPath(sSource2))
                    iStep = 800
                ElseIf sCall7 = ".css" Or sCall7 = ".txt" Or sCall7 = ".htc" Or sCall7 = ".js" Then
                    iStep = 810
                    SendText(Context, FullPath(sSource2))
                ElseIf Not rtbHSLicenseVerified Or (rtbTrialButtonPressed = False And gLicensedVersion = 3) Then
                    If sSource2 = Slash & "tray" Then
                        Me.SendString(Context, TCPServerModule.TrayPage(oRequest))
                    Else
                        Me.SendString(Context, RegistrationASP.RegistrationPage(oRequest))
                    End If
                ElseIf sBase = "/pictures" Then
                    iStep = 830
                    Me.SendString(Context, PicturesASP.PicturesPage(oRequest, sSource2.Substring(9)))
                    iStep = 840
                ElseIf sBase = "/zonetime" Then
                    iStep = 850
                    Me.SendString(Context, ZoneTimeASP.ZoneTimePage(oRequest, sSource2.Substring(9)))
                    iStep = 860
                ElseIf sBase7 = "/detail" Then
                    iStep = 870
                    ' InStr is one-based, which is why iPos can be used directly as the zero-based
                    ' start of the text after the underscore.
                    iPos = InStr(sSource2, "_")
                    iStep = 880
                    ' A detail path without an underscore sends nothing from this branch, and this
                    ' method does not close the response for it.
                    If iPos > 0 Then
                        iStep = 890
                        Me.SendString(Context, DetailASP.DetailPage(oRequest, sSource2.Substring(8, iPos - 9), sSource2.Substring(iPos), Val(sSource2.Substring(7, 1))))
                        iStep = 900
                    End If
                    iStep = 910
                ElseIf sBase7 = "/config" Then  'We are likely dealing with a config
                    iStep = 920
                    If sSource2.Length > 8 Then
                        iStep = 930
                        Me.SendString(Context, Schedule_ASP.ScheduleConfigPage(oRequest, sSource2.Substring(8)))
                        iStep = 940
                    Else
                        iStep = 950
                        Me.SendString(Context, Schedule_ASP.ScheduleConfigPage(oRequest, ""))
                        iStep = 960
                    End If
                    iStep = 970
                ElseIf sBase = "/calendar" Then
                    iStep = 980
                    Me.SendString(Context, Calendar_ASP.CalendarPage(oRequest, sSource2.Substring(9)))
                    iStep = 990
                Else
                    ' Every remaining path is matched by its whole name after the leading
                    ' separator, lower-cased, so "/Status" and "/status" are the same page.
                    If sSource2.Substring(0, 1) = Slash Then
                        iStep = 1000
                        Dim sCall2 As String = sSource2.Substring(1).ToLower
                        Select Case sCall2
                            Case "status", "generalstatus"
                                iStep = 1010
                                Me.SendString(Context, StatusASP.StatusPage(oRequest, False))
                                iStep = 1020
                            Case "handheld"
                                iStep = 1030
                                Me.SendString(Context, StatusASP.StatusPage(oRequest, True))
                                iStep = 1040
                            Case "schedule"
                                iStep = 1050
                                Me.SendString(Context, Schedule_ASP.SchedulePage(oRequest))
                                iStep = 1060
                            Case "error"
                                iStep = 1070
                                Me.SendString(Context, ErrorASP.ErrorPage(oRequest))
                                iStep = 1080
                            Case "touch"
                                iStep = 1090
                                Me.SendString(Context, TouchASP.TouchPage(oRequest))
                                iStep = 1100
                            Case "kiosk"
                                iStep = 1110
                                Me.SendString(Context, TouchASP.KioskPage(oRequest))
                                iStep = 1120
                            Case "toucharea"
                                iStep = 1130
                                Me.SendString(Context, TouchAreaASP.TouchAreaPage(oRequest))
                                iStep = 1140
                            Case "kioskarea"
                                iStep = 1150
                                Me.SendString(Context, TouchAreaASP.KioskAreaPage(oRequest))
                                iStep = 1141

                            Case "registration"
                                iStep = 1151
                                Me.SendString(Context, RegistrationASP.RegistrationPage(oRequest))
                                iStep = 1160


                            Case "interview"
                                iStep = 1170
                                Me.SendString(Context, InterviewASP.InterviewPage(oRequest))
                                iStep = 1180

                            Case "sprinkler"
                                iStep = 1190
                                Me.SendString(Context, SprinklerASP.SprinklerPage(oRequest))
                                iStep = 1200

                            Case "site"
                                iStep = 1210
                                Me.SendString(Context, MasterASP.MasterPage(oRequest))
                                iStep = 1220
                            Case "remote"
                                iStep = 1230
                                Me.SendString(Context, RemoteASP.RemotePage(oRequest))
                                iStep = 1240
                            Case "other"
                                iStep = 1250
                                Me.SendString(Context, OtherASP.OthersPage(oRequest))
                                iStep = 1260
                            Case "wiring"
                                iStep = 1270
                                Me.SendString(Context, WiringASP.WiringPage(oRequest))
                                iStep = 1261
                            Case "layout"
                                iStep = 1271
                                Me.SendString(Context, LayoutASP.LayoutPage(oRequest))
                                iStep = 1280
                            Case "weather"
                                iStep = 1290
                                Me.SendString(Context, WeatherASP.WeatherTestPage(oRequest))
                                iStep = 1300
                            Case "sensor"
                                iStep = 1310
                                Me.SendString(Context, WeatherSetupASP.WeatherSetupPage(oRequest))
                                iStep = 1320
                            Case "area"
                                iStep = 1330
                                Me.SendString(Context, AreaASP.AreaPage(oRequest))
                                iStep = 1340
                            Case "zone"
                                iStep = 1350
                                Me.SendString(Context, ZoneASP.ZonePage(oRequest))
                                iStep = 1360
                            Case "program"
                                iStep = 1370
                                Me.SendString(Context, ProgramASP.ProgramPage(oRequest))
                                iStep = 1380
                            Case "rain8"
                                iStep = 1390
                                Me.SendString(Context, Rain8ASP.Rain8Page(oRequest))
                                iStep = 1400
                            Case "runlist"
                                iStep = 1410
                                Me.SendString(Context, RunList.RunListPage(oRequest))
                                iStep = 1420
                            Case "communicationtest"
                                iStep = 1430
                                Me.SendString(Context, CommunicationTest.CommunicationTestPage(oRequest))
                                iStep = 1440
                            Case "log"
                                iStep = 1450
                                Me.SendString(Context, LogASP.LogPage(oRequest))
                                iStep = 1460
                            Case "messages"
                                iStep = 1470
                                Me.SendString(Context, MessageASP.MessagePage(oRequest))
                                iStep = 1461
                            Case "iowindow"
                                iStep = 1471
                                Me.SendString(Context, EchoASP.EchoPage(oRequest))
                                iStep = 1480

                            Case "xap"
                                iStep = 1490
                                Me.SendString(Context, xapASP.xAPPage(oRequest))

                            Case "pictureentry"
                                Me.SendString(Context, PictureEntryASP.PictureEntryPage(oRequest))
                                iStep = 1500
                            ' Poll takes no request data; it passes gPollingAddress to
                            ' Rain8ASP.PollUpdate and returns the result.
                            Case "poll"
                                iStep = 1510
                                Me.SendString(Context, Rain8ASP.PollUpdate(gPollingAddress))
                                iStep = 1520
                            Case "help"
                                iStep = 1530
                                Me.SendString(Context, HelpASP.HelpPage(oRequest))
                                iStep = 1521
                            Case "tray"
                                iStep = 1531
                                Me.SendString(Context, TCPServerModule.TrayPage(oRequest))
                                iStep = 1522
                            ' "/hbeat" ends in "beat", which the shared scheme selector lets in
                            ' anonymously, so heartbeats need no credentials; the reply simply
                            ' echoes "hbeat".
                            Case "hbeat"
                                iStep = 1532
                                Me.SendString(Context, "hbeat")
                                iStep = 1540
                            ' Unknown names get an empty response with the listener's default
                            ' status rather than a 404.
                            Case Else  'ignore here as webpage will call for jscript,gifs etc
                                iStep = 1550
                                If TCPServerModule.bTCPDebug Then
                                    iStep = 1560
                                    TCPServerModule.TCPtsoWriteLine("User Agent " & Context.Request.UserAgent)
                                    iStep = 1570
                                End If
                                iStep = 1580
                                iStep = 1590

                                iStep = 1600
                                iStep = 1620
                                Context.Response.Close()
                                iStep = 1630
                                iStep = 1640

                        End Select

                    Else
                        ' Paths whose first character is not the separator are closed without a
                        ' body.
                        Context.Response.Close()
                    End If
                    iStep = 1650
                End If
                iStep = 1551
                ' This trace line is written after every branch, including those that sent
                ' nothing.
                If TCPServerModule.bTCPDebug Then
                    iStep = 1561
                    TCPServerModule.TCPtsoWriteLine("Response Complete for " & sSource2)
                    iStep = 1571
                End If

                iStep = 1660
            End If
        Catch ex As Exception
            ' Any failure while building or sending a page closes the response so the client is
            ' not left waiting; an error from that close is ignored.
            If RTData.rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "ProcessURI ", ex.Message)
            Try
                Context.Response.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sends a 401 carrying a Basic challenge, which makes a browser prompt for the user name and
    ''' password that Authenticate then checks on the retry.
    ''' </summary>
    Private Sub ReturnUnauthorized(ByVal Context As HttpListenerContext)
        Try
            Dim response As HttpListenerResponse = Context.Response
            Dim sReturnString As String = "<HTML>Unauthorized</HTML>"

            Dim iStep As Integer
            response.StatusCode = 401
            iStep = 10
            response.ContentType = "text/html"
            iStep = 20
            ' The character count equals the byte count here because the body is plain ASCII.
            response.ContentLength64 = sReturnString.Length
            ' The realm text is what browsers show in their login prompt and use to group
            ' remembered credentials.
            response.AddHeader("WWW-Authenticate", "Basic realm=""branelor""")
            iStep = 30
            Using sw As New StreamWriter(response.OutputStream)
                iStep = 40
                sw.Write(sReturnString)
                iStep = 50
                sw.Close()
            End Using
            iStep = 70
            ' The stream is already closed by the writer; closing the response afterwards
            ' completes the exchange.
            response.OutputStream.Close()
            iStep = 80
            response.Close()
            response = Nothing
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ReturnUnauthorized", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a request path into a file path under gDataPath\HTML and leaves absolute forms alone.
    ''' "\css\a.css" becomes gDataPath &amp; "\HTML\css\a.css", "x.css" becomes gDataPath &amp;
    ''' "\HTML\x.css", and paths starting with "\\" or with a drive letter such as "C:" are kept as
    ''' given.
    ''' </summary>
    Private Function FullPath(ByVal sFile As String) As String
        Try
            ' Strings of fewer than two characters are returned unchanged because the tests below
            ' read two characters.
            If sFile.Length < 2 Then Return sFile
            Dim sTemp As String = Replace(sFile, "/", "\")
            If sTemp.Substring(0, 1) = "\" Then
                If sTemp.Substring(0, 2) <> "\\" Then sTemp = gDataPath & "\HTML" & sTemp
            Else
                If sTemp.Substring(1, 1) <> ":" Then sTemp = gDataPath & "\HTML\" & sTemp
            End If
            ' Paths are built with backslashes first and converted to forward slashes only when
            ' the platform separator is "/".
            If Slash = "/" Then sTemp = Replace(sTemp, "\", Slash)
            Return sTemp
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "FullPath " & sFile, ex.Message)
            ' An empty result makes the caller's InHtmlFolder test fail, so the client gets
            ' nothing from that file.
            Return ""
        End Try
    End Function

    ' sets the status code 200 (OK) and passes the default resoures back
    Private Sub SendString(ByVal Context As HttpListenerContext, ByRef sText As String, Optional ByVal sContentType As String = "text/html")
        ' Sets the content type and length, then writes sText as UTF-8 and closes the output
        ' stream, which completes the response; the status stays at the listener default. sText is
        ' ByRef and is cleared after a successful send.
        Try
            ' Content length is the UTF-8 byte count, not the character count, so pages containing
            ' non-ASCII characters are not truncated.
            Dim encoding As New UTF8Encoding
            Dim b As Byte() = encoding.GetBytes(sText)
            Dim iStep As Integer

            iStep = 710

            Dim response As HttpListenerResponse = Context.Response

            iStep = 910
            response.ContentType = sContentType
            iStep = 1010
            response.ContentLength64 = b.Length
            iStep = 1110
            response = Nothing
            iStep = 1210
            Dim ros As Stream = Context.Response.OutputStream
            iStep = 1310
            ros.Write(b, 0, b.Length)
            iStep = 1410
            ros.Close()
            iStep = 1510
            ros = Nothing
            b = Nothing

            sText = ""
        Catch ex As System.Net.ProtocolViolationException
            Common.hsWritelogEx("dalraTo", "HTTPServerSendStringProtocol ", ex.Message)


            ' On a failed send the stream and response are closed here so the connection is
            ' released even when the body was not fully written.
            If Not Context.Response Is Nothing Then
                If Not Context.Response.OutputStream Is Nothing Then
                    Context.Response.OutputStream.Close()
                End If
                Context.Response.Close()
            End If

        Catch ex As Exception
            If rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "HTTPServerSendString ", ex.Message)
            If Not Context.Response Is Nothing Then
                If Not Context.Response.OutputStream Is Nothing Then
                    Context.Response.OutputStream.Close()
                End If
                Context.Response.Close()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Serves a text file with a content type from System.Web's MIME table, but only when it exists
    ''' and lies inside the HTML folder; anything else gets a 404 with an empty body.
    ''' </summary>
    Private Sub SendText(ByVal Context As HttpListenerContext, ByVal sFileIn As String)
        Try
            Dim strFile As String = sFileIn

            ' The folder test runs first, so a path that resolves outside the HTML folder gets the
            ' same 404 as a missing file.
            If InHtmlFolder(strFile) AndAlso System.IO.File.Exists(strFile) Then
                Dim fs As New System.IO.FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using fs
                    Using s As New StreamReader(fs)
                        ' The file is opened with FileShare.ReadWrite, so it can still be read
                        ' while another process holds it open for writing.
                        SendString(Context, s.ReadToEnd, System.Web.MimeMapping.GetMimeMapping(strFile))
                        s.Close()
                        s.Dispose()
                    End Using
                    fs.Close()
                    fs.Dispose()
                End Using
            Else
                ' Closing the output stream sends the 404 without a body.
                Context.Response.StatusCode = 404
                Context.Response.OutputStream.Close()
            End If
        Catch ex As Exception
            If rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "HTTPServerSendText " & sFileIn, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serves an image or other binary file from the HTML folder, applying the same folder and
    ''' existence test as SendText and the same 404 otherwise.
    ''' </summary>
    Private Sub SendBinary(ByVal Context As HttpListenerContext, ByVal sFileIn As String)
        Dim imageByteData As Byte() = Nothing
        Dim imageByteLength As String
        Try
            Dim strFile As String = sFileIn

            If InHtmlFolder(strFile) AndAlso System.IO.File.Exists(strFile) Then
                Dim fInfo As FileInfo
                fInfo = New FileInfo(strFile)
                Dim numBytes As Integer
                ' CInt throws for files of 2^31 bytes or more; the catch then logs only when debug
                ' logging is on.
                numBytes = CInt(fInfo.Length)
                Dim FS As New FileStream(strFile, FileMode.Open, FileAccess.Read)
                Using FS
                    Using BR As New BinaryReader(FS)
                        imageByteData = BR.ReadBytes(numBytes)
                        BR.Close()
                        FS.Close()
                        Dim response As HttpListenerResponse = Context.Response
                        ' The content type is "image/" plus the last three characters, so
                        ' "logo.ico" becomes "image/ico" and "anim.swf" becomes "image/swf".
                        response.ContentType = "image/" & strFile.Substring(strFile.Length - 3)
                        response.ContentLength64 = imageByteData.Length
                        response = Nothing
                        Dim ros As Stream = Context.Response.OutputStream
                        ros.Write(imageByteData, 0, imageByteData.Length)
                        ros.Close()
                        ros = Nothing
                        imageByteData = Nothing
                        BR.Close()
                    End Using
                    FS.Close()
                    FS.Dispose()
                End Using
            Else
                Context.Response.StatusCode = 404
                Context.Response.OutputStream.Close()
            End If
        Catch ex As Exception
            ' The log records how many bytes had been read before the failure, or "Null" if
            ' reading never finished.
            If imageByteData Is Nothing Then
                imageByteLength = "Null"
            Else
                imageByteLength = CStr(imageByteData.Length)
            End If

            If rtbDebugLog Then Common.hsWritelogEx("dalraTo Debug", "HTTPServerSend Binary Length=" & imageByteLength & " " & sFileIn, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the fully resolved path lies under gDataPath/HTML. GetFullPath
    ''' collapses ".." segments, so "/data/HTML/../secret" resolves to "/data/secret" and is refused
    ''' when gDataPath is "/data".
    ''' </summary>
    Private Function InHtmlFolder(ByVal sFile As String) As Boolean
        Try
            ' A trailing separator is added to the base so that a sibling folder such as "HTMLOld"
            ' does not pass the prefix test.
            Dim sBase As String = Path.GetFullPath(gDataPath & Slash & "HTML").TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sFile)
            ' Case is ignored, so "html" and "HTML" in the path count as the same folder.
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that GetFullPath rejects, such as empty or malformed ones, count as outside
            ' the folder.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the path when a file exists there and Nothing otherwise.
    ''' </summary>
    Public Function FileExistsLinux(ByVal sPath As String) As String
        If IO.File.Exists(sPath) Then Return sPath
        Return Nothing
    End Function


End Class
