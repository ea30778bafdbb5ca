Class HSLinkClass
    Public link As String
    Public linktext As String
    Public page_title As String

    Function BuildPage() As String
        BuildPage = RedirPage(New Request(0))
    End Function

    Function PagePut(ByVal Data As String) As String
        '  created a post request manually here and send it through the redirect page
        ' string build the data into the post command
        Dim postRequest As New Request(0)
        Try
            postRequest.AddPostData(Data)
            PagePut = RedirPage(postRequest)
        Catch ex As Exception
            Call Common.hsWritelogEx("dalraTo", "HSLink PagePut", ex.Message)
            ' On any failure callers get an empty string, never an exception.
            PagePut = ""
        End Try
    End Function

    Function RedirPage(ByVal oRequest As Object) As String
        Try
            Dim Tmp As String
            Dim ti(1) As String
            Using page As New FastString
                With page
                    If bTCPServer Or HS3 Then 'Redirect to new TCP webserver
                        ' Setting window.parent's location moves the whole enclosing page, not
                        ' only this frame.
                        .Add("<HTML><BODY onload=""window.parent.location.href='http://")
                        ti = Headers.GetServerIP(oRequest)
                        .Add(ti(0))
                        .Add(":")
                        .Add(ti(1))
                        .Add("/sprinkler'"">")
                    Else   'Redirect to asp page in HS web server
                        .Add("<HTML><BODY onload=""window.parent.location.href='/dalraTo/dalraTo.asp?Page=sprinkler'"">")
                    End If
                    .Add("</BODY></HTML>")
                    ' The text is copied out before the builder is disposed.
                    Tmp = .Value

                    .Dispose()
                End With
            End Using
            RedirPage = Tmp
        Catch ex As Exception
            Call Common.hsWritelogEx("dalraTo", "HSLink RedirPage", ex.Message)
            RedirPage = ""
        End Try
    End Function
End Class
