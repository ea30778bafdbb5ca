#Region "Imports"
Imports System
Imports System.IO
Imports System.Net
#End Region
Public Class HTTPServer
    Implements IDisposable
    Private disposed As Boolean = False
    Private listener As HttpListener
    Private bShutdown As Boolean = False

    ' Implement IDisposable.
    ' Do not make this method virtual.
    ' A derived class should not be able to override this method.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SupressFinalize to
        ' take this object off the finalization queue 
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub
    ' Dispose(ByVal disposing As Boolean) executes in two distinct scenarios.
    ' If disposing equals true, the method has been called directly
    ' or indirectly by a user's code. Managed and unmanaged resources
    ' can be disposed.
    ' If disposing equals false, the method has been called by the 
    ' runtime from inside the finalizer and you should not reference 
    ' other objects. Only unmanaged resources can be disposed.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not disposed Then
            ' If disposing equals true, dispose all managed 
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
            End If

            ' Clean up unmanaged resources here.
            If listener IsNot Nothing Then listener.Close()
        End If
        disposed = True
    End Sub

    Sub New()
        Try
            ' create a server at this port  
            ' redirect output as HTML

            ' lets first kill the http cache of all html files

            Dim sDir As String = String.Concat(gDataPath, Slash, "HTML", Slash, "Cache")
            If IO.Directory.Exists(sDir) = False Then
                IO.Directory.CreateDirectory(sDir)
            End If
            ClearCache()

            listener = New HttpListener

            listener.Prefixes.Add("http://*:" & gServerPort & "/")

            If gLoginUserName <> "" Then
                listener.AuthenticationSchemeSelectorDelegate = New AuthenticationSchemeSelector(AddressOf AuthenticationSchemeForClient)
            Else
                listener.AuthenticationSchemes = AuthenticationSchemes.Anonymous
            End If
            listener.Start()

            ' Handle requests 
            Dim x As Short
            For x = 0 To 49
                Dim worker As HttpWorker = New HttpWorker()
                Dim result As IAsyncResult = listener.BeginGetContext(New AsyncCallback(AddressOf worker.Handle), listener)
            Next

        Catch ex As Exception
            hsWritelogEx("dalraTo", "HTTP Server New Port" & gServerPort, ex.Message)

        End Try
        ' start listens. 
        ' BeginGetContext causes that system creates a new system thread. 

    End Sub

    Public Sub Shutdown()
        Try
            If listener IsNot Nothing Then
                bShutdown = True
                listener.Stop()
                listener.Abort()
            End If

        Catch ex As Exception
            ' not worth doing anything abuot and wont happen often at all :)
        End Try

    End Sub 'Closes Socket connect and Ends running thread

    Public ReadOnly Property ShuttingDown() As Boolean
        Get
            Return bShutdown
        End Get
    End Property

    Private Sub ClearCache()
        Try
            Dim sDir As String = String.Concat(gDataPath, Slash, "HTML", Slash, "Cache")

            Dim filenames As String() = System.IO.Directory.GetFiles(sDir, "*.*")
            If filenames.Length > 0 Then
                For Each filename In filenames

                    Try
                        System.IO.File.Delete(filename)
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception
            If (rtbDebugLog = True) Then
                hsWritelogEx("dalraTo Debug", "ClearCache", ex.Message)
            End If
            Exit Sub
        End Try
    End Sub

    Public Shared Function AuthenticationSchemesForClient(ByVal request As System.Net.HttpListenerRequest) As AuthenticationSchemes
        ' Discription: This function is called each time a new client connects to the server
        ' do we check to see if the default username and password has been changed ?
        ' if we dont have a gLOginUserName then there is no security so dont check
        ' this is page specific - add to the end of the page - like /sync --
        Dim sFilePart As String
        Dim sDesc As String

        Try
            If request Is Nothing Then
                Throw New ArgumentNullException("request")
            End If

            If gLoginUserName = "" Then ' security turned off
                Return AuthenticationSchemes.Anonymous
            End If

            sFilePart = request.Url.LocalPath
            sDesc = If(request.Url Is Nothing OrElse sFilePart.Length < 4, "", sFilePart.Substring((sFilePart.Length - 4)).ToLower())
            If request.LocalEndPoint.Address.Equals(request.RemoteEndPoint.Address) Then
                Return AuthenticationSchemes.Anonymous
            End If

            If (sDesc = "tray" OrElse sDesc = "beat") Then ' let the tray tool in
                Return AuthenticationSchemes.Anonymous
            End If
            If LocalSubnetChecker.CheckIsLocalSubnet(request.LocalEndPoint.Address, request.RemoteEndPoint.Address) Then
                Return AuthenticationSchemes.Anonymous
            End If
            'if we arent on an authorized sub net and we fall thru this is one we need to return "TRUE"
            ' we would end up here if we cemke in from outside..

            Return AuthenticationSchemes.Basic
        Catch ex As Exception
            If (rtbDebugLog = True) Then
                hsWritelogEx("dalraTo Debug", "AuthenticationSchemesForClient", ex.Message)
            End If
            Return AuthenticationSchemes.Basic
        End Try
    End Function

    Public Function AuthenticationSchemeForClient(ByVal request As System.Net.HttpListenerRequest) As AuthenticationSchemes
        ' Discription: This function is called each time a new client connects to the server
        ' do we check to see if the default username and password has been changed ?
        ' if we dont have a gLOginUserName then there is no security so dont check
        ' this is page specific - add to the end of the page - like /sync --
        ' if we get a heartbeat from tray we dont want to.

        Try
            Return AuthenticationSchemesForClient(request)

        Catch ex As Exception
            If (rtbDebugLog = True) Then
                hsWritelogEx("dalraTo Debug", "AuthenticationSchemeForClient", ex.Message)
            End If
            Return AuthenticationSchemes.Basic
        End Try
    End Function

    Public Function xAuthenticationSchemeForClient(ByVal request As System.Net.HttpListenerRequest) As AuthenticationSchemes
        ' Discription: This function is called each time a new client connects to the server
        ' do we check to see if the default username and password has been changed ?
        ' if we dont have a gLOginUserName then there is no security so dont check
        ' this is page specific - add to the end of the page - like /sync --

        If (request.RemoteEndPoint.Address.Equals(System.Net.IPAddress.Loopback) = True) Then

            If LoginDictionary.ContainsKey("127.0.0.1") = False Then
                LoginDictionary.Add("127.0.0.1", "")
            End If
            Return AuthenticationSchemes.Anonymous
        End If


        ' first see if the connecting user is in the login IP drop list

        Dim s As String = request.RemoteEndPoint.ToString
        Dim x As Integer = InStr(s, "::")

        If s.Substring(0, 3) = "::1" Then
            If LoginDictionary.ContainsKey(s) = False Then
                LoginDictionary.Add(s, "")
            End If
            Return AuthenticationSchemes.Anonymous
            'Loopback ::1

        End If


        If x = 0 Then
            ' IPv4 address
            Dim loc As Integer = InStrRev(s, ":")
            If loc > 0 Then
                s = s.Substring(0, loc - 1)
            End If
        Else
            ' IPV6 address
            Dim loc As Integer
            Dim new_loc As Integer = InStrRev(s, ":")
            If (new_loc > 0) And (new_loc > loc + 1) Then
                s = s.Substring(0, new_loc - 1)
            End If
        End If

        If (LoginDictionary.ContainsKey(s) = True) Then
            Return AuthenticationSchemes.Anonymous
        End If

        Dim IPList() As String = GetIPList() ' sorted as IPv6 then IPV4


        For i = 0 To IPList.Length - 1 ' not case sensitive
            If s = IPList(i) Then
                LoginDictionary.Add(s, "")
                Return AuthenticationSchemes.Anonymous
            End If
        Next

        Dim sFilePart As String = request.Url.LocalPath

        Dim sDesc As String = sFilePart.Substring((sFilePart.Length - 4)).ToLower()

        ' dont check the herbeat or the tray needs to be updated each time
        If sDesc = "tray" Or sDesc = "beat" Then
            Return AuthenticationSchemes.Anonymous
        End If

        Dim sFirstPart As String
        Dim sLastPart As String

        ' To modify the above code to do this - its nice to add to the look up table 
        ' that way we wont have to do this comparision again later...

        If x = 0 Then 'ipv4
            sFirstPart = s.Substring(0, InStrRev(s, "."))
            For i = 0 To IPList.Length - 1 ' no case sensitive
                Dim loc As Integer = InStrRev(IPList(i), ".")
                If loc > 0 Then
                    If (sFirstPart = IPList(i).Substring(0, loc)) Then
                        ' we match so add this to the dictionary
                        If LoginDictionary.ContainsKey(s) = False Then
                            LoginDictionary.Add(s, "")
                        End If
                        Return AuthenticationSchemes.Anonymous
                    End If
                End If
            Next

        Else
            sLastPart = s.Substring(0, x) ' x is the index into the string that holds the first part
            For i = 0 To IPList.Length - 1  ' not case sensitive
                Dim loc As Integer = InStrRev(IPList(i), "::")
                If loc > 0 Then
                    If (IPList(i).Substring(0, loc) = sLastPart) Then
                        ' we match so add this to the dictionary
                        LoginDictionary.Add(s, "")
                        Return AuthenticationSchemes.Anonymous
                    End If
                End If
            Next
        End If

        'if we arent on an authorized sub net and we fall thru this is one we need to return "TRUE"

        Return AuthenticationSchemes.Basic

    End Function

    Private Sub DisplayWebHeaderCollection(ByVal request As HttpListenerRequest)

        Dim headers As System.Collections.Specialized.NameValueCollection = request.Headers
        For Each key As String In headers.AllKeys
            Dim values As String() = headers.GetValues(key)
            If values.Length > 0 Then
                For Each value As String In values
                Next value
            End If
        Next key
    End Sub
End Class
