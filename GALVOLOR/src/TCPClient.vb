' Runs background HTTP downloads in nine slots, indexed 0 to 8. On a slot's first use, GetURL sets
' up a one-shot 45 s timer in rtoINET_Timer and tsoNet objects for a URL file and a download file.
' Each call then writes the URL to that file and to the slot's URL field, and starts the timer and
' a new thread running the slot's DownloadURL method. That method fetches the URL with WebClient
' and decodes it as ASCII into rtsINET_Data. It then stops the timer and rewrites the download
' file, unless a newer request for the slot has replaced its thread. Finalize closes the files of
' each slot that was set up.
Imports System.Net
Imports System.Threading

Friend Class TCPClient
    Dim URL0 As String
    Dim URL1 As String
    Dim URL2 As String
    Dim URL3 As String
    Dim URL4 As String
    Dim URL5 As String
    Dim URL6 As String
    Dim URL7 As String
    Dim URL8 As String

    Dim thread0 As Thread
    Dim thread1 As Thread
    Dim thread2 As Thread
    Dim thread3 As Thread
    Dim thread4 As Thread
    Dim thread5 As Thread
    Dim thread6 As Thread
    Dim thread7 As Thread
    Dim thread8 As Thread

    ''' <summary>
    ''' Inclusive bounds: nine elements, 0 to 8, one per slot.
    ''' </summary>
    Public tsoURL(8) As tsoNet
    Public tsoData(8) As tsoNet

    Public Sub New()
        MyBase.New()

        Call Class_Initialize_Renamed()
    End Sub

    Protected Overrides Sub Finalize()
        Call Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Runs from Finalize. Downloads already running are not stopped. tsoData needs no Nothing
    ''' check of its own, because GetURL creates both file objects of a slot together.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        Dim Index As Short

        thread0 = Nothing
        thread1 = Nothing
        thread2 = Nothing
        thread3 = Nothing
        thread4 = Nothing
        thread5 = Nothing
        thread6 = Nothing
        thread7 = Nothing
        thread8 = Nothing

        For Index = 0 To 8
            If tsoURL(Index) IsNot Nothing Then
                tsoURL(Index).Close()
                tsoURL(Index) = Nothing
                tsoData(Index).Close()
                tsoData(Index) = Nothing
                rtoINET_Timer(Index) = Nothing
            End If
        Next Index
    End Sub

    Private Sub Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Only index 0 to 8 works, since tsoURL and tsoData have no other elements.
    ''' </summary>
    Public Sub GetURL(ByVal index As Short, ByVal sURL As String)
        If rtoINET_Timer(index) Is Nothing Then
            rtoINET_Timer(index) = New Timers.Timer
            With rtoINET_Timer(index)
                ' AutoReset False makes the timer elapse once, 45000 ms = 45 s after each Start,
                ' unless a download stops it first.
                .AutoReset = False
                .Interval = 45000
                .Stop()
            End With
            ' For index 3 the files are URL3.txt and Download3.txt in the Data, dalraTo folder
            ' under gDataPath.
            tsoURL(index) = New tsoNet(gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "URL" & index & ".txt")
            tsoData(index) = New tsoNet(gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "Download" & index & ".txt")
        End If

        tsoURL(index).Clear()
        tsoURL(index).Writeline(sURL)

        ' Each case repeats the same steps with its own URL field, thread field and DownloadURL
        ' method.
        Select Case index
            Case 0
                ' Stop then Start restarts the full 45 s countdown.
                rtoINET_Timer(0).Stop()
                ' Set before the thread starts, since DownloadURL0 reads URL0 first thing.
                URL0 = sURL
                ' An earlier thread for this slot is not stopped; it runs on, but drops its result
                ' once this one has replaced it.
                thread0 = Nothing
                thread0 = New Thread(AddressOf DownloadURL0)
                ' Started before the thread, so a download that finishes at once stops a running
                ' timer rather than one started after it.
                rtoINET_Timer(0).Start()
                ' A new thread is a foreground thread, so a pending download keeps the process
                ' alive.
                thread0.Start()
            Case 1
                rtoINET_Timer(1).Stop()
                URL1 = sURL
                thread1 = Nothing
                ' DownloadURL1 compares itself with thread1, so this field and that method must
                ' stay paired.
                thread1 = New Thread(AddressOf DownloadURL1)
                rtoINET_Timer(1).Start()
                thread1.Start()
            Case 2
                rtoINET_Timer(2).Stop()
                URL2 = sURL
                thread2 = Nothing
                thread2 = New Thread(AddressOf DownloadURL2)
                rtoINET_Timer(2).Start()
                thread2.Start()
            Case 3
                rtoINET_Timer(3).Stop()
                URL3 = sURL
                thread3 = Nothing
                thread3 = New Thread(AddressOf DownloadURL3)
                rtoINET_Timer(3).Start()
                thread3.Start()
            Case 4
                rtoINET_Timer(4).Stop()
                URL4 = sURL
                thread4 = Nothing
                thread4 = New Thread(AddressOf DownloadURL4)
                rtoINET_Timer(4).Start()
                thread4.Start()
            Case 5
                rtoINET_Timer(5).Stop()
                URL5 = sURL
                thread5 = Nothing
                thread5 = New Thread(AddressOf DownloadURL5)
                rtoINET_Timer(5).Start()
                thread5.Start()
            Case 6
                rtoINET_Timer(6).Stop()
                URL6 = sURL
                thread6 = Nothing
                thread6 = New Thread(AddressOf DownloadURL6)
                rtoINET_Timer(6).Start()
                thread6.Start()
            Case 7
                rtoINET_Timer(7).Stop()
                URL7 = sURL
                thread7 = Nothing
                thread7 = New Thread(AddressOf DownloadURL7)
                rtoINET_Timer(7).Start()
                thread7.Start()
            Case 8
                rtoINET_Timer(8).Stop()
                URL8 = sURL
                thread8 = Nothing
                thread8 = New Thread(AddressOf DownloadURL8)
                rtoINET_Timer(8).Start()
                thread8.Start()
        End Select
    End Sub
    ''' <summary>
    ''' Runs on slot 0's thread from GetURL. rtsINET_Data(0) is emptied before the blocking
    ''' download, so it reads empty while the download runs and after a failure. Every exception,
    ''' such as a WebException for an error status, is swallowed. The timer is then left to elapse
    ''' and Download0.txt stays unchanged.
    ''' </summary>
    Public Sub DownloadURL0()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 0
        Try
            Using Client As New WebClient
                ' Copied once, so a later GetURL that changes URL0 does not alter this request.
                uri = URL0
20:             rtsINET_Data(index) = ""
                Bytes = Client.DownloadData(uri)
                ' A request made for this slot since then takes over its timer, data and file.
                If Thread.CurrentThread IsNot thread0 Then Exit Sub
                ' ASCII decoding turns each byte above 127 into '?'.
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using

            ' Only a current, successful download gets here, so only it keeps the 45 s timer from
            ' elapsing.
            rtoINET_Timer(index).Stop()
            ' Clear then Writeline, as GetURL does for the URL file, so the file holds just this
            ' response.
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 1 copy of DownloadURL0.
    ''' </summary>
    Public Sub DownloadURL1()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 1
        Try
            Using Client As New WebClient
20:             rtsINET_Data(index) = ""
                uri = URL1
                Bytes = Client.DownloadData(uri)
                ' Compared with thread1, so GetURL's case 1 and this method must keep using the
                ' same field.
                If Thread.CurrentThread IsNot thread1 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 2 copy of DownloadURL0, paired with URL2 and thread2.
    ''' </summary>
    Public Sub DownloadURL2()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 2
        Try
            Using Client As New WebClient
20:             rtsINET_Data(index) = ""
                uri = URL2
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread2 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 3 copy of DownloadURL0, writing Download3.txt on success.
    ''' </summary>
    Public Sub DownloadURL3()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 3
        Try
            Using Client As New WebClient
20:             rtsINET_Data(index) = ""

                uri = URL3
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread3 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 4 copy. Called directly instead of through GetURL, it writes nothing: the current
    ''' thread is not thread4, and with no URL set the download throws.
    ''' </summary>
    Public Sub DownloadURL4()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 4
        Try
            Using Client As New WebClient
20:             rtsINET_Data(index) = ""
                uri = URL4
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread4 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 5 copy; results go to rtsINET_Data(5) and Download5.txt.
    ''' </summary>
    Public Sub DownloadURL5()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 5
        Try
            Using Client As New WebClient
20:             rtsINET_Data(index) = ""
                uri = URL5
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread5 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 6 copy of DownloadURL0.
    ''' </summary>
    Public Sub DownloadURL6()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 6
        Try
            Using Client As New WebClient
20:             rtsINET_Data(index) = ""
                uri = URL6
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread6 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 7 copy. Here rtsINET_Data(7) is emptied before the WebClient is created, so even a
    ''' failure creating it leaves the slot empty.
    ''' </summary>
    Public Sub DownloadURL7()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        index = 7
        Try
20:         rtsINET_Data(index) = ""
            Using Client As New WebClient
                uri = URL7
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread7 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using
            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Slot 8 copy; setting index inside the Try changes nothing, since that assignment cannot
    ''' throw.
    ''' </summary>
    Public Sub DownloadURL8()
        Dim index As Short
        Dim Bytes() As Byte
        Dim uri As String

        Try
            index = 8
            Using Client As New WebClient
                uri = URL8
20:             rtsINET_Data(index) = ""
                Bytes = Client.DownloadData(uri)
                If Thread.CurrentThread IsNot thread8 Then Exit Sub
                rtsINET_Data(index) = System.Text.Encoding.ASCII.GetString(Bytes)
                Bytes = Nothing
                Client.Dispose()
            End Using

            rtoINET_Timer(index).Stop()
            tsoData(index).Clear()
            tsoData(index).Writeline(rtsINET_Data(index))

        Catch ex As Exception
        End Try
    End Sub
End Class
