''' <summary>
''' Builds a one-line HTML page whose body onload sends the parent window to the interview page.
''' BuildPage and PagePut each create a fresh Request, with PagePut adding the posted data, and hand
''' it to RedirPage. RedirPage builds an absolute URL from the server host and port when the TCP
''' server flag or HS3 is on, and a relative dalraTo.asp path otherwise.
''' </summary>
Class ConfigLinkClass
    Public link As String
    Public linktext As String
    Public page_title As String
    Public Function BuildPage() As String
        ' A new Request with no post data is enough, since RedirPage reads the request only to
        ' look up the server host and port.
        Dim oRequest As New Request(0)
        BuildPage = RedirPage(oRequest)
    End Function
    ''' <summary>
    ''' Posted data is added to the request but does not change the target, which is always the
    ''' interview page.
    ''' </summary>
    Public Function PagePut(ByVal Data As String) As String
        Try
20:         Dim oRequest As New Request(0)
40:         oRequest.AddPostData(Data)
50:         PagePut = RedirPage(oRequest)
        Catch ex As Exception
70:         Common.hsWritelog("dalraTo", "ConfigLink PagePut")
            ' Errors are logged and give an empty page.
            PagePut = ""
        End Try
    End Function
    Public Function RedirPage(ByVal oRequest) As String
        ' Replaced by the GetServerIP result; element 0 is written as the host and element 1 as
        ' the port, giving host:port.
        Dim a(1) As String
        Dim sPageHtml As String
        Try
            Using HTML As New FastString
                With HTML
50:                 If TCPServerModule.bTCPServer = True Or GlobalData.HS3 = True Then
60:                     .Add("<HTML><BODY onload=""window.parent.location.href='http://")
                        a = Headers.GetServerIP(oRequest)
70:                     .Add(a(0))
80:                     .Add(":")
90:                     .Add(a(1))
100:                    .Add("/interview'"">")
110:
                    Else
120:                    .Add("<HTML><BODY onload=""window.parent.location.href='/dalraTo/dalraTo.asp?Page=interview'"">")
130:
                    End If
140:                .Add("</BODY></HTML>")
150:                sPageHtml = .Value
                    ' The text is taken from .Value before Dispose, so the result is kept once the
                    ' Using block ends.
                    .Dispose()
160:
                End With
            End Using

            RedirPage = sPageHtml
        Catch ex As Exception
180:        Common.hsWritelogEx("dalraTo", "ConfigLink ReDirPage", ex.Message)
            RedirPage = ""
        End Try
    End Function
End Class ''configlink
