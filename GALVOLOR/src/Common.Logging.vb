Partial Module Common
    ''' <summary>
    ''' The trace file: the /messages page shows its lines that start with "True", and the debug
    ''' upload on /other mails it. The IO file is what /iowindow shows.
    ''' </summary>
    Private Const TRACE_FILE As String = "StartupTrace.txt"
    Private Const ECHO_FILE As String = "Echo.txt"

    ''' <summary>
    ''' Logs and blinks: the message goes to the log (hsWritelogNoBlink) and, unless it is a
    ''' "dalraTo Debug" line, becomes a notice (True line in the trace, tray Message=, gTrace).
    ''' </summary>
    Public Sub hsWritelog(ByVal sType As String, ByVal sMsg As String)
        hsWritelogNoBlink(sType, sMsg)
        If sType <> GlobalData.PLUGIN_DEBUG Then TraceLine(sType, sMsg, True)
    End Sub

    Public Sub hsWritelogEx(ByVal sType As String, ByVal sWhere As String, ByVal sMsg As String)
        hsWritelog(sType, sWhere & " " & sMsg)
    End Sub

    ''' <summary>
    ''' Logs without a notice: hs.Writelog (host log and xAP) and, while debugging, the debug file.
    ''' Debug lines go to the debug file only: the xAP send logs a debug line of its own, so with
    ''' the log sent to xAP they would call each other without end.
    ''' Every failure is swallowed, since a failing logger has nowhere to report to.
    ''' </summary>
    Public Sub hsWritelogNoBlink(ByVal sType As String, ByVal sMsg As String)
        Try
            If GlobalData.hs IsNot Nothing AndAlso sType <> GlobalData.PLUGIN_DEBUG Then GlobalData.hs.Writelog(sType, sMsg)
            If GlobalData.Debugtso IsNot Nothing Then GlobalData.Debugtso.WriteLine(Now & " | " & sType & " | " & sMsg)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub hsWritelogNoBlinkEx(ByVal sType As String, ByVal sWhere As String, ByVal sMsg As String)
        hsWritelogNoBlink(sType, sWhere & " " & sMsg)
    End Sub

    ''' <summary>
    ''' Writes sText to the trace; bNotify makes it a notice, bLog also sends it to the log.
    ''' </summary>
    Public Sub TraceMessage(ByVal sText As String, Optional ByVal bNotify As Boolean = False, Optional ByVal bLog As Boolean = False)
        TraceLine(GlobalData.PLUGIN_NAME, sText, bNotify)
        If bLog Then hsWritelogNoBlink(GlobalData.PLUGIN_NAME, sText)
    End Sub

    ''' <summary>
    ''' Appends "True time | type | text" (False for a plain trace) to the trace file, opened on
    ''' first use. A notice also becomes the tray's Message= (until /messages or the tray
    ''' acknowledges it) and the newest of the three lines in gTrace.
    ''' </summary>
    Private Sub TraceLine(ByVal sType As String, ByVal sMsg As String, ByVal bNotify As Boolean)
        Try
            Dim sLine As String = Now & " | " & sType & " | " & sMsg
            If GlobalData.tsoTrace Is Nothing Then GlobalData.tsoTrace = OpenDataFile(TRACE_FILE)
            If GlobalData.tsoTrace IsNot Nothing Then
                SyncLock GlobalData.tsoTrace.SyncRoot
                    GlobalData.tsoTrace.Writeline(CStr(bNotify) & " " & sLine)
                End SyncLock
            End If
            If bNotify Then
                GlobalData.gTrace(0) = GlobalData.gTrace(1)
                GlobalData.gTrace(1) = GlobalData.gTrace(2)
                GlobalData.gTrace(2) = sLine
                RTData.rtsLastNotifyMessage = sMsg
                GlobalData.gNotifyMessage = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to the IO file, emptied once it passes EchoBufferSize, and
    ''' sends it to xAP when gXAPEcho is set.
    ''' </summary>
    Public Sub EchoText(ByVal s As String)
        Try
            If GlobalData.gXAPEcho Then xAPModule.FormatEcho(s)
            If GlobalData.tsoEcho Is Nothing Then GlobalData.tsoEcho = OpenDataFile(ECHO_FILE)
            If GlobalData.tsoEcho IsNot Nothing Then
                SyncLock GlobalData.tsoEcho.SyncRoot
                    If FileLen(DataFolder() & GlobalData.Slash & ECHO_FILE) > GlobalData.EchoBufferSize Then GlobalData.tsoEcho.Clear()
                    GlobalData.tsoEcho.Writeline(Now & " | " & s)
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens sName in HTML/dalraTo/Data, emptied, or returns Nothing while that folder is not
    ''' there yet (gDataPath not set, or RegisterCallback1 has not created it).
    ''' </summary>
    Private Function OpenDataFile(ByVal sName As String) As tsoNet
        If Not System.IO.Directory.Exists(DataFolder()) Then Return Nothing
        OpenDataFile = New tsoNet(DataFolder() & GlobalData.Slash & sName)
        OpenDataFile.Clear()
    End Function

    Private Function DataFolder() As String
        Return GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Data"
    End Function

    ''' <summary>
    ''' Moves the splash form's progress bar to iPercent of its width, labelled sText.
    ''' </summary>
    Public Sub StartupProgress(ByVal iPercent As Integer, ByVal sText As String)
        Try
            If RTData.oSplash IsNot Nothing Then
                RTData.oSplash.aProgress.Width = RTData.oSplash.Width * iPercent / 100
                RTData.oSplash.aProgress.Text = sText
                Application.DoEvents()
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "StartupProgress", ex.Message)
        End Try
    End Sub

    Public Function GetLogical(ByVal s As String) As Boolean
        Return ToBoolean(s)
    End Function

    ''' <summary>
    ''' Standalone e-mail: one message carrying every attachment, sent with the framework's SMTP
    ''' client to the server, port, SSL and login that OthersIni read from dalraTo.ini.
    ''' </summary>
    Public Sub SendEmail(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal colAttachments As Collection)
        Try
            Using oMessage As New System.Net.Mail.MailMessage(sFrom, sTo, sSubject, sBody)
                If colAttachments IsNot Nothing Then
                    For Each sFile As String In colAttachments
                        oMessage.Attachments.Add(New System.Net.Mail.Attachment(sFile))
                    Next
                End If
                Using oClient As New System.Net.Mail.SmtpClient(GlobalData.gSMTPServer, CInt(Val(GlobalData.gSMTPPort)))
                    oClient.EnableSsl = GlobalData.gSSLRequired
                    If GlobalData.gAuthRequired Then oClient.Credentials = New System.Net.NetworkCredential(GlobalData.gUserName, GlobalData.gPassword)
                    oClient.Send(oMessage)
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SendEmail", ex.Message)
        End Try
    End Sub
End Module
