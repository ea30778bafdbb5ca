' Holds general helpers and one small queue-entry class. The helpers escape text for HTML,
' gzip-compress a file next to itself and expand a gzip file back to text, stop or launch
' processes named RESTART, delete the oldest debug logs until a byte amount is freed, total a
' folder's size recursively, and run a short background ping. Most helpers catch their own errors
' and pass them to hsWritelogEx or the console instead of rethrowing. DecompressFile can throw to
' its caller. CommQueue holds one data value whose retry counter is reset to 2 by Add or AddDC and
' decremented by each read of Retry.
Option Strict Off
Option Explicit On
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO

Partial Module Common

#Region "Global Variables"

#End Region

#Region "Function - EncodeHTML"
    ''' <summary>
    ''' Builds the result one character at a time in a FastString. Characters that matter in markup
    ''' or in backslash-escaped strings become entities, and everything else is copied unchanged.
    ''' For example, a&lt;b'c becomes a&amp;lt;b&amp;#39;c. A Nothing argument throws when Length is
    ''' read.
    ''' </summary>
    Public Function EncodeHTML(ByVal sText As String) As String
        Using oText As New FastString
            With oText

                For I As Integer = 1 To sText.Length

                    Dim sNextCharacter As String = sText.Substring(I - 1, 1)

                    ' Characters strictly between ' and < pass through first. These are ( ) * + ,
                    ' - . / the digits : and ;, and handling this common case early keeps the
                    ' later tests rare.
                    If sNextCharacter > "'" And sNextCharacter < "<" Then
                        .Add(sNextCharacter)
                    ElseIf sNextCharacter = "\" Then
                        .Add("&#92;")
                    ElseIf sNextCharacter > ">" Then
                        .Add(sNextCharacter)
                    ElseIf sNextCharacter = "&" Then
                        .Add("&amp;")
                    ElseIf sNextCharacter = """" Then
                        .Add("&quot;")
                    ElseIf sNextCharacter = "'" Then
                        .Add("&#39;")
                    ElseIf sNextCharacter = "<" Then
                        .Add("&lt;")
                    ElseIf sNextCharacter = ">" Then
                        .Add("&gt;")
                    Else
                        .Add(sNextCharacter)
                    End If
                Next I

                Return .Value
            End With
        End Using
    End Function

#End Region

#Region "Routine - MemoryFix"
    ''' <summary>
    ''' Reads the whole file into memory and writes its gzip form beside it, replacing the extension
    ''' with gz. For example, C:\logs\debug.txt becomes C:\logs\debug.gz. InStrRev gives the 1-based
    ''' position of the last dot, so Substring(0, iPos) keeps the dot itself.
    ''' </summary>
    Public Sub CompressFile(ByVal Filename As String)
        Try
            ' Make sure we close "sourceFile" when we are done
            Dim fiSource As System.IO.FileInfo ' sourceFile tells windows to open a specified file
            Dim iPos As Integer
            fiSource = New FileInfo(Filename)
            Using fsSource As System.IO.FileStream = fiSource.OpenRead()
                ' Length is a Long assigned to an Integer under Option Strict Off, so a file too
                ' large for Integer raises an overflow that the Catch below logs.
                Dim iFileLen As Integer = fsSource.Length
                ' An empty source produces no gz file at all.
                If iFileLen > 0 Then
                    Dim contents(iFileLen - 1) As Byte
                    fsSource.Read(contents, 0, iFileLen)
                    Call fsSource.Close()

                    ' Now that the source file has been loaded into memory encode the data into the destination
                    iPos = InStrRev(Filename, ".")
                    Dim sOutputFilename As String = Filename.Substring(0, iPos)
                    ' Any earlier gz output is removed, so each call leaves only the latest
                    ' compression.
                    If System.IO.File.Exists(sOutputFilename & "gz") = True Then
                        Call System.IO.File.Delete(sOutputFilename & "gz")
                    End If
                    Using fsenc As System.IO.FileStream = System.IO.File.Create(sOutputFilename & "gz")
                        Using zip As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(fsenc, System.IO.Compression.CompressionMode.Compress)
                            Call zip.Write(contents, 0, contents.Length) ' as you may see we write the zipped form of the file
                            ' into the new file that we create, that's actually the hole compressing thing
                            ' yes indeed, the compression thing is only this. This line and the one below are
                            ' actually the real compressing thing. Pretty tiny for all that stuff yes..
                            Call zip.Close()
                            Call zip.Dispose()
                        End Using

                    End Using
                End If
            End Using
        Catch ex As Exception
            ' Failures are logged, not rethrown, so callers cannot tell whether the gz file was
            ' written.
            hsWritelogEx("dalraTo", "CompressFile " & Filename, ex.Message)
        End Try
    End Sub
#End Region

#Region "Routine - Decompress"

    ''' <summary>
    ''' Expands a gzip file into a sibling file with .zip replaced by .txt, so data.zip is written
    ''' to data.txt. The whole output is held in one buffer, which is sized from the length stored
    ''' at the end of the gzip data.
    ''' </summary>
    Public Sub DecompressFile(ByVal sourceFile As String)
        ' A missing source throws to the caller before any stream is opened.
        If Not (System.IO.File.Exists(sourceFile)) Then
            Throw New System.IO.FileNotFoundException
        End If

        Dim sourceStream As FileStream = Nothing
        Dim destinationStream As FileStream = Nothing
        Dim decompressionStream As System.IO.Compression.GZipStream = Nothing

        ' get filename for resulting file
        Dim destinationFile As String = Replace(sourceFile, ".zip", ".txt")

        ' Streams are opened inside the Try so the Finally below can close whichever ones were
        ' created before a failure.
        Try

            ' speciying the right filemode is vitally important
            sourceStream = New FileStream(sourceFile, FileMode.Open)

            ' here we are... the GZipStream ;-)
            decompressionStream = New  _
               System.IO.Compression.GZipStream( _
                  sourceStream, _
                  System.IO.Compression.CompressionMode.Decompress, True)

            ' rise the ones with green stamps ;-)
            Dim quickBuffer(4) As Byte

            ' hold lenght of file in memory (size)
            Dim memberDataLength As Int32

            ' The last four bytes contain the length
            ' of the original file
            Dim countLength As Integer = CInt(sourceStream.Length) - 4

            ' Read the last 4 bytes from the compressed file into a byte array
            sourceStream.Position = countLength
            ' The gzip format stores the uncompressed length in its last four bytes, so this value
            ' sizes the output buffer before decompression starts.
            sourceStream.Read(quickBuffer, 0, 4)

            ' Reset the stream
            sourceStream.Position = 0

            ' Convert the array into an integer
            memberDataLength = BitConverter.ToInt32(quickBuffer, 0)

            ' read decompressed file into memory, defining the total
            ' length of it and get the actual size of it in recLen
            Dim buffer(memberDataLength + 100) As Byte
            ' The array has memberDataLength + 101 slots. With reads of at most 100 bytes, the
            ' last read still fits when the output matches the stored length. For example, a
            ' stored length of 250 gives 351 slots, and reads of 100, 100, 50 and then 0 leave
            ' totlen at 250.
            Dim reclen, offset, totlen As Integer
            offset = 0
            totlen = 0

            Do
                reclen = decompressionStream.Read(buffer, offset, 100)
                ' have we reached the end of the decompressed bytestream yet?
                If reclen = 0 Then
                    Exit Do
                End If
                offset = offset + reclen
                totlen = totlen + reclen
            Loop

            ' create the new file and dump the decompressed bytes into it
            destinationStream = New FileStream(destinationFile, FileMode.Create)

            destinationStream.Write(buffer, 0, totlen)

            ' flush the stream to make sure all bytes are written to disk
            destinationStream.Flush()

        Catch ex As ApplicationException
            ' Only ApplicationException is caught here, so I/O and format errors still reach the
            ' caller after the Finally closes the streams.
            MessageBox.Show(ex.Message, "An Error occured during compression", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Finally
            If Not (sourceStream Is Nothing) Then
                sourceStream.Close()
            End If

            ' The GZipStream was created with leaveOpen True, so closing it does not close
            ' sourceStream, and both are closed separately.
            If Not (decompressionStream Is Nothing) Then
                decompressionStream.Close()
            End If

            If Not (destinationStream Is Nothing) Then
                destinationStream.Close()
            End If
        End Try
    End Sub
#End Region

#Region "Sub - StopRestart" ' Kill any restart processes 
    ''' <summary>
    ''' Kills every process named RESTART and waits up to five seconds for each to exit. If one
    ''' exits on its own before Kill, the exception ends the loop and is logged.
    ''' </summary>
    Public Sub StopRestart()
        Try
            If Process.GetProcessesByName("RESTART").Length > 0 Then
                Dim aRestart() As Process
                Dim oRestart As Process
                Dim i As Integer
                aRestart = Process.GetProcessesByName("RESTART")

                For i = 0 To aRestart.Length - 1
                    oRestart = aRestart(i)
                    Call oRestart.Kill()
                    oRestart.WaitForExit(5000)
                    oRestart.Close()
                Next
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "Stop Restart", ex.Message)
        End Try
    End Sub
#End Region

#Region "Sub - Delete oldest debug files limit by size"
    ''' <summary>
    ''' nBytes is the amount of space to free, not a size limit. Debug files are deleted oldest
    ''' first, and deletion stops once the freed bytes reach nBytes.
    ''' </summary>
    Public Sub DeleteDebugByAge(ByVal nBytes As Double)
        Try
            Dim sDebugFiles() As String
            Dim sDebugFileList As New SortedList(Of DateTime, String)
            Dim sTemp As String
            Dim nFileLength As Long
            Dim dtFileDateTime As DateTime
            Dim nTotalBytes As Double
            Dim sRemove() As String


            sDebugFiles = Directory.GetFiles(RTData.rtsDebugFolder, "dalraTo_GeneralDebug*.txt")

            For Each sTemp In sDebugFiles
                Try
                    Dim finfo As New FileInfo(sTemp)
                    dtFileDateTime = finfo.LastWriteTime
                    ' SortedList rejects duplicate keys, so files with equal write times are
                    ' pushed one second later until each has a unique key and none is dropped.
                    While sDebugFileList.ContainsKey(dtFileDateTime) = True
                        dtFileDateTime = DateAdd("s", 1, dtFileDateTime)
                    End While
                    ' The path and the length are packed into one string with ~ and split apart
                    ' again below.
                    sDebugFileList.Add(dtFileDateTime, sTemp & "~" & finfo.Length.ToString)
                Catch ex As Exception

                End Try

            Next

            nTotalBytes = nBytes

            ' SortedList enumerates keys in ascending order, so the oldest files come first. For
            ' example, with nBytes 1500 and files of 1000, 800 and 600 bytes, the first two are
            ' deleted (1500 to 500 to -300), and the third is kept.
            For Each xItem As KeyValuePair(Of DateTime, String) In sDebugFileList
                sRemove = Split(xItem.Value, "~")
                If nTotalBytes > 0 Then
                    Try
                        Call File.Delete(sRemove(0))
                        nTotalBytes = nTotalBytes - Val(sRemove(1))
                    Catch
                    End Try
                Else
                    Exit For
                End If
            Next

        Catch ex As Exception
            hsWritelogEx("dalraTo", "DeleteDebugByAge", ex.Message)
        End Try

    End Sub
#End Region

#Region "Function - GetFolderSize"
    ''' <summary>
    ''' Sums the lengths of all files under the path, recursing into every subfolder. On an error
    ''' the function logs and returns the default 0, so a failing subfolder adds nothing while its
    ''' parent keeps counting.
    ''' </summary>
    Public Function GetFolderSize(ByVal physicalPath As String) As Double
        Try
            Dim iFolderSize As Double
            iFolderSize = 0
            Dim dirInfo As New IO.DirectoryInfo(physicalPath)
            Dim aFiles As Array = dirInfo.GetFiles
            Dim aDirectories As Array = dirInfo.GetDirectories

            For Each searchFile As IO.FileInfo In aFiles
                iFolderSize = iFolderSize + searchFile.Length
            Next

            For Each sd As IO.DirectoryInfo In aDirectories
                iFolderSize = iFolderSize + GetFolderSize(sd.FullName)
            Next

            Return iFolderSize

        Catch ex As Exception
            hsWritelogEx("dalraTo", "GetFolderSize " & physicalPath, ex.Message)
        End Try

    End Function
#End Region

#Region "Sub - SpawnRestart"
    ''' <summary>
    ''' Launches RESTART.exe from the HomeSeer path only when none is already running, passing this
    ''' process's name as its argument. Shell with Wait False returns without waiting for it.
    ''' </summary>
    Public Sub SpawnRestart()
        Try
            Dim aRestart() As Process

            aRestart = Process.GetProcessesByName("RESTART")
            ' no restart shell
            If aRestart.Length = 0 Then
                Call Shell(GlobalData.gHomeseerPath & GlobalData.Slash & "RESTART.exe " & Process.GetCurrentProcess.ProcessName, AppWinStyle.MinimizedFocus, False)
            End If


        Catch ex As Exception
            Console.WriteLine("SpawnRestart Error " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Sub - Ping"
    ''' <summary>
    ''' Runs PingMe on its own thread so the caller is not held for up to two seconds.
    ''' </summary>
    Private Sub PingMeThread()
        Try
            Dim t As New Thread(New ThreadStart(AddressOf PingMe))
            t.Start()
        Catch ex As Exception
            Console.WriteLine("PingThread Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts ping with gHostIP as its arguments, gives it two seconds, and kills it if it is still
    ''' running. Its output and result are not examined.
    ''' </summary>
    Private Sub PingMe()
        Try
            Dim p As Process
            Dim s As ProcessStartInfo
            s = New ProcessStartInfo("ping", GlobalData.gHostIP)
            p = Process.Start(s)
            p.WaitForExit(2000)
            If p.HasExited = False Then
                p.Kill()
            End If
            p.Close()


        Catch ex As Exception
            hsWritelogEx("dalraTo", "Ping", ex.Message)
        End Try
    End Sub
#End Region

End Module

#Region "Class - CommQueue"
''' <summary>
''' Holds one queued data value with its status and retry counters, and is exposed to COM under the
''' given ProgID.
''' </summary>
<ProgId("CommQueue_NET.CommQueue")> Public Class CommQueue
    ' Information about one data element

    Private sDataValue As String
    Private sStatus As String
    Private iRetry As Short
    Private sDC, sCommand As String
    Private iCommandRetryCount As Short

    Private iIndex As Short

    ''' <summary>
    ''' Loading a value through Add clears the DC and status fields and resets the retry counter to
    ''' 2.
    ''' </summary>
    Public WriteOnly Property Add() As String
        Set(ByVal Value As String)
            sDataValue = Value
            sDC = ""
            iRetry = 2
            sStatus = ""
        End Set
    End Property

    ''' <summary>
    ''' Each read consumes a retry. After Add, the first read leaves 1 and the second leaves 0, and
    ''' both return the value. The third leaves -1 and returns an empty string, so even a debugger
    ''' inspection uses up a retry.
    ''' </summary>
    Public ReadOnly Property Retry() As String
        Get
            iRetry = iRetry - 1
            If iRetry < 0 Then Return ("")
            Return (sDataValue)
        End Get
    End Property

    Public Property index() As Short
        Get
            Return (iIndex)
        End Get
        Set(ByVal Value As Short)
            iIndex = Value
        End Set
    End Property


    ''' <summary>
    ''' RetryCount exposes the same counter that Retry decrements, so setting it changes how many
    ''' more reads of Retry return the value.
    ''' </summary>
    Public Property [RetryCount]() As Short
        Get
            Return (iRetry)
        End Get
        Set(ByVal Value As Short)
            iRetry = Value
        End Set
    End Property

    ''' <summary>
    ''' This counter is separate from the retry counter, and neither Add nor AddDC resets it.
    ''' </summary>
    Public Property [CommandRetryCount]() As Short
        Get
            Return (iCommandRetryCount)
        End Get
        Set(ByVal Value As Short)
            iCommandRetryCount = Value
        End Set
    End Property

    Public ReadOnly Property [DataValue]() As String
        Get
            Return (sDataValue)
        End Get
    End Property

    Public ReadOnly Property [DC]() As String
        Get
            Return (sDC)
        End Get
    End Property

    Public Property [Status]() As String
        Get
            Return (sStatus)
        End Get
        Set(ByVal Value As String)
            sStatus = Value 'record status 0/1 pending/complete
        End Set
    End Property

    Public Property [Command_Renamed]() As String
        Get
            Return (sCommand)
        End Get
        Set(ByVal Value As String)
            sCommand = Value
        End Set
    End Property

    ''' <summary>
    ''' Like Add, this sets the value and resets the retry counter to 2, but it stores s2 in the DC
    ''' field and leaves Status unchanged.
    ''' </summary>
    Public Sub [AddDC](ByVal s As String, ByVal s2 As String)
        sDataValue = s
        sDC = s2
        iRetry = 2
    End Sub

End Class
#End Region
