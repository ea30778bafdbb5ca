'*****************************************************************************************************
' RESTART
'
' The restart helper of dalraTo. The tray and the plug-in start it as "RESTART.exe <process name>"
' (dalraToTraySetup.Launch and GetTrayData, Common.SpawnRestart), only while no RESTART process
' runs, and kill it on a deliberate exit (mnuExit_Click, Common.StopRestart). It waits until the
' named process has ended, starts dalraTo.exe from its own folder again, and ends.
'*****************************************************************************************************
Module RESTART

    Sub Main(ByVal args() As String)
        Try
            If args.Length > 0 Then
                For Each p As Process In Process.GetProcesses()
                    If IsNamed(p, args(0)) Then
                        ' Polled, because under Mono WaitForExit returns at once for a process
                        ' that this one did not start.
                        Do Until p.HasExited
                            Threading.Thread.Sleep(1000)
                        Loop
                    End If
                Next
            End If

            ' The tray starts this as "<folder>\RESTART.exe", so a "\" in the path is a folder
            ' separator here too (under Mono it would otherwise be part of the file name).
            Dim sFolder As String = IO.Path.GetDirectoryName(Replace(Reflection.Assembly.GetExecutingAssembly().Location, "\", IO.Path.DirectorySeparatorChar))
            Dim startInfo As New ProcessStartInfo(IO.Path.Combine(sFolder, "dalraTo.exe"))
            startInfo.WorkingDirectory = sFolder
            startInfo.UseShellExecute = False
            Process.Start(startInfo)
        Catch ex As Exception
            Console.WriteLine("RESTART " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' True when the process has the given name. Under Mono another managed program is named
    ''' after the runtime (mono-sgen), so there its command line, which holds "name.exe", is
    ''' looked at as well.
    ''' </summary>
    Private Function IsNamed(ByVal p As Process, ByVal sName As String) As Boolean
        Try
            If String.Equals(p.ProcessName, sName, StringComparison.OrdinalIgnoreCase) Then Return True
            If IO.File.Exists("/proc/" & p.Id & "/cmdline") Then
                For Each sArg As String In IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0))
                    If String.Equals(IO.Path.GetFileName(Replace(sArg, "\", "/")), sName & ".exe", StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End If
        Catch
            ' a process that ended meanwhile is not waited for
        End Try
        Return False
    End Function

End Module
