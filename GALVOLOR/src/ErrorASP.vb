''' <summary>
''' Returns a small error page whose message is chosen by the Number query value. Each call also
''' resets GlobalData.gPopupIndex to 0.
''' </summary>
Module ErrorASP
    Public Function ErrorPage(ByVal RequestObject) As String
        Dim sHTML As String
        Dim sError() As String
        Dim errornumber As Int16
        Try


            ' The leading comma leaves entry 0 empty, so only Numbers 1 to 5 pick a message.
            ' Missing or non-numeric input reads as 0 and gives "". A value too large for Int16
            ' throws, is caught, and also gives "".
            sError = Split(",Module address must be defined before programming EPROM,Timer values are out of the range supported by module,Timeout when reading EPROM,EPROM write failure reported,Timeout on command Acknowledge when reading module", ",")
            errornumber = CShort(Val(Common.hsQueryString(RequestObject, "Number")))
            GlobalData.gPopupIndex = 0

            If Val(CStr(errornumber)) > 0 And Val(CStr(errornumber)) <= (sError.Length - 1) Then
                sHTML = "<HTML><HEAD><Title>dalraTo Error Detected&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</title><body bgcolor='black'><font color='white'><b>" + sError(errornumber) + "</font><br></body></html>"
            Else
                sHTML = ""
            End If

            ErrorPage = sHTML

        Catch ex As Exception
            Common.hsWritelog("dalraTo", "ErrorPage")
            ErrorPage = ""
        End Try
    End Function

End Module
