''' <summary>
''' Decodes a multipart/form-data request body into an HttpForm. A plain part gives its text. A
''' file part is written into the cache folder and gives "saved path,original file name", which
''' AcceptPictureEntry and AcceptConfigSelections split at the comma; a file input left empty
''' gives "". Decode returns Nothing after logging any error.
''' </summary>
Public Class MultipartDecoder
    Private sCacheDir As String

    Public Sub New(ByVal sCacheFolder As String)
        sCacheDir = sCacheFolder
    End Sub

    Public Function Decode(ByVal oStream As System.IO.Stream, ByVal sContentType As String, ByVal oEncoding As System.Text.Encoding, ByVal lLength As Long) As HttpForm
        Try
            Dim oForm As New HttpForm
            Dim abBody() As Byte
            Dim sBoundary As String = HeaderParameter(sContentType, "boundary")
            If sBoundary = "" Then Return Nothing

            Using oBody As New System.IO.MemoryStream(CInt(Math.Max(lLength, 0)))
                oStream.CopyTo(oBody)
                abBody = oBody.ToArray()
            End Using

            ' Each part starts after "--boundary" and its data ends at CRLF "--boundary"; "--"
            ' straight after a boundary closes the body.
            Dim abDelimiter() As Byte = System.Text.Encoding.ASCII.GetBytes("--" & sBoundary)
            Dim abDataEnd() As Byte = System.Text.Encoding.ASCII.GetBytes(vbCrLf & "--" & sBoundary)
            Dim abHeaderEnd() As Byte = System.Text.Encoding.ASCII.GetBytes(vbCrLf & vbCrLf)
            Dim iPos As Integer = IndexOf(abBody, abDelimiter, 0)
            Do While iPos >= 0
                iPos += abDelimiter.Length
                If iPos + 1 >= abBody.Length OrElse (abBody(iPos) = 45 AndAlso abBody(iPos + 1) = 45) Then Exit Do
                Dim iHeaderEnd As Integer = IndexOf(abBody, abHeaderEnd, iPos)
                If iHeaderEnd < 0 Then Exit Do
                Dim iData As Integer = iHeaderEnd + abHeaderEnd.Length
                Dim iDataEnd As Integer = IndexOf(abBody, abDataEnd, iData)
                If iDataEnd < 0 Then Exit Do

                Dim sName As String = Nothing
                Dim sFileName As String = Nothing
                Dim sValue As String
                For Each sLine As String In Split(oEncoding.GetString(abBody, iPos, iHeaderEnd - iPos), vbCrLf)
                    If sLine.StartsWith("Content-Disposition:", StringComparison.OrdinalIgnoreCase) Then
                        sName = HeaderParameter(sLine, "name")
                        sFileName = HeaderParameter(sLine, "filename")
                    End If
                Next

                If sFileName Is Nothing Then
                    sValue = oEncoding.GetString(abBody, iData, iDataEnd - iData)
                ElseIf sFileName = "" Then
                    sValue = ""
                Else
                    ' Some browsers send the client's full path; only the name after the last
                    ' separator is kept.
                    sFileName = sFileName.Substring(Math.Max(sFileName.LastIndexOf("\"c), sFileName.LastIndexOf("/"c)) + 1)
                    Dim sSaved As String = sCacheDir & Slash & System.IO.Path.GetRandomFileName()
                    Using oFile As New System.IO.FileStream(sSaved, System.IO.FileMode.Create)
                        oFile.Write(abBody, iData, iDataEnd - iData)
                    End Using
                    sValue = sSaved & "," & sFileName
                End If
                If sName IsNot Nothing Then
                    oForm.Fields.Add(New KeyValuePair(Of String, String)(sName, sValue))
                End If

                iPos = iDataEnd + 2
            Loop

            Return oForm
        Catch ex As Exception
            hsWritelogEx("dalraTo", "MultipartDecoder Decode", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Value of a "name=value" parameter in a header line, unquoted; Nothing when absent.
    ''' </summary>
    Private Function HeaderParameter(ByVal sHeader As String, ByVal sParameter As String) As String
        For Each sPart As String In Split(sHeader, ";")
            Dim sTrimmed As String = sPart.Trim()
            If sTrimmed.StartsWith(sParameter & "=", StringComparison.OrdinalIgnoreCase) Then
                Return sTrimmed.Substring(sParameter.Length + 1).Trim(""""c)
            End If
        Next
        Return Nothing
    End Function

    Private Function IndexOf(ByVal abData() As Byte, ByVal abFind() As Byte, ByVal iStart As Integer) As Integer
        For i As Integer = iStart To abData.Length - abFind.Length
            Dim j As Integer = 0
            Do While j < abFind.Length AndAlso abData(i + j) = abFind(j)
                j += 1
            Loop
            If j = abFind.Length Then Return i
        Next
        Return -1
    End Function
End Class
