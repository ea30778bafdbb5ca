#Region "Imports"
Imports System
#End Region
Module HTMLIncludes
    ' these subs replace the xlations dlls 
    Public Function FormatCell(ByVal sCell As String, ByVal sColor As String, ByVal sSpan As String, ByVal sAlign As String) As String

        Return Headers.XFormatCell(sCell, sColor, sSpan, sAlign)

    End Function
    Public Function CustomHeader(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, ByVal s5 As String, ByVal s6 As String, ByVal s7 As String, ByVal s8 As String, ByVal s9 As String, ByVal s10 As String, ByVal s11 As String, ByVal oRequest As Object) As String
        Dim sHeader As String

        Try
            ' DALRATO uses its own headers for HS3 to support new menu function!
            ' HS3 uses the same goodies as HS2 with a differnet login page - so check HS2
20:         If (gHS2Headers And (HS2 Or HS3)) Then

                'OK we have homeseer unless we register we cant reset the link back to our own server :(
30:             If (gmcsLogoURL <> "") Then

40:                 If (InStr(gmcsLogoURL, ":") > 0) Then

50:                     sHeader = Replace(oHS.GetPageHeader(s1, Replace(Replace(s2, "onload=", ""), "'", ""), s3, False, False, False, False, False), "<a href=""http://www.homeseer.com"" target=""_blank"">", "<a href=""" + gmcsLogoURL + """ target=""_top"">", 1, , CompareMethod.Text) & AddSprinklerLinks(oRequest)

                    Else
71:
70:                     sHeader = Replace(oHS.GetPageHeader(s1, Replace(Replace(s2, "onload=", ""), "'", ""), s3, False, False, False, False, False), "<a href=""http://www.homeseer.com"" target=""_blank"">", "<a href=""/" + gmcsLogoURL + """ target=""_top"">", 1, , CompareMethod.Text) & AddSprinklerLinks(oRequest)
                    End If
                Else
100:                sHeader = oHS.GetPageHeader(s1, "", "", False, False, False, False, False) & AddSprinklerLinks(oRequest)
                End If

            Else
130:            sHeader = XCustomHeader(s1, s2, s3, s4, s5, s6, s7, s8, s9, s10, s11, oRequest)

            End If

        Catch ex As Exception

160:        hsWritelogEx("dalraTo", "CustomHeader", ex.Message)
            sHeader = ""
        End Try
        Return sHeader
    End Function

    Public Function customfooter() As String
        Return Replace(XCustomFooter(), """powered.jpg""", """/powered.jpg""", 1, , CompareMethod.Text)
    End Function

End Module
