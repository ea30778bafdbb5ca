Partial Module Calendar_ASP
    ''' <summary>
    ''' Run once at start, after the HTML folders are made. On Linux (Slash "/") file names are
    ''' case-sensitive, but the calendar names its images in fixed case. Each of those images whose
    ''' exact name is missing is copied from a file in the same folder whose name differs only in
    ''' case, so the web server finds it under the name the page asks for.
    ''' </summary>
    Public Sub LinuxTemplate()
        Dim sFile As String = ""
        Try
            If Slash <> "/" Then Exit Sub
            For Each sImage As String In Split("Sensors/blank1.gif,Sensors/blank3.gif,Sensors/humidity.gif,SprinklerOff.gif,SprinklerFuture.gif,FertOff.gif,FertFuture.gif,green4.gif", ",")
                sFile = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Images" & Slash & sImage
                Dim sFolder As String = IO.Path.GetDirectoryName(sFile)
                If Not IO.File.Exists(sFile) AndAlso IO.Directory.Exists(sFolder) Then
                    For Each sFound As String In IO.Directory.GetFiles(sFolder)
                        If String.Compare(IO.Path.GetFileName(sFound), IO.Path.GetFileName(sFile), StringComparison.OrdinalIgnoreCase) = 0 Then
                            IO.File.Copy(sFound, sFile)
                            Exit For
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            hsWritelogEx("dalraTo", "LinuxTemplate " & sFile, ex.Message)
        End Try
    End Sub
End Module
