' Builds the detail page for a device and date by upper-casing the device name, passing it to
' BuildDetailPage, and returning an empty string if anything throws.
Partial Module DetailASP
    Dim sSort As String
    Dim bAscending As Boolean

    Public Function DetailPage(ByVal RequestObject As Object, ByVal sDevice As String, ByVal sDate As String, ByVal iCalendarMode As Short) As String
        Dim sUCDevice As String
        Try

            ' In Visual Basic, Nothing also equals "", so a missing device becomes "" while others
            ' are upper-cased, e.g. "pump1" becomes "PUMP1".
            If sDevice = "" Then
                sUCDevice = ""
            Else
                sUCDevice = sDevice.ToUpper
            End If

            DetailPage = BuildDetailPage(sUCDevice, sDate, iCalendarMode)

        Catch ex As Exception
            ' Logs the exception message, and the caller gets an empty string rather than an
            ' exception.
            Common.hsWritelogEx("dalraTo", "DetailPage", ex.Message)
            DetailPage = ""
        End Try
    End Function

End Module
