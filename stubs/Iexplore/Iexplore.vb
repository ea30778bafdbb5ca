'*****************************************************************************************************
' Iexplore
'
' Stand-in for the browser (Internet Explorer), a host program. The tray opens its pages by starting
' "Iexplore <url>" (dalraToTraySetup.LaunchBrowser). This prints the URL and hands it on to the
' machine's URL opener, xdg-open, when there is one.
'*****************************************************************************************************
Module Iexplore

    Sub Main(ByVal args() As String)
        Dim sUrl As String = String.Join(" ", args)

        Console.WriteLine(sUrl)
        Try
            Dim startInfo As New ProcessStartInfo("xdg-open", """" & sUrl & """")
            startInfo.UseShellExecute = False
            Process.Start(startInfo)
        Catch ex As Exception
            ' no URL opener on this machine: the printed URL is all
        End Try
    End Sub

End Module
