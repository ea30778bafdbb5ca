''' <summary>
''' Gathers one HTTP request's method, page, headers, query-string fields and form fields into
''' case-insensitive dictionaries, either from an HttpListenerContext through GetRequest or from raw
''' socket text fed chunk by chunk to DoIt. On the raw path the first chunk goes through ParsePage,
''' which splits out the request line, the headers and any body, and later chunks are treated purely
''' as body. POST bodies go to AddPostData until their summed length reaches the Content-Length
''' header. A key=value pair cut off at a chunk's end is kept as an orphan tail and is parsed only
''' when the next chunk arrives or FlushRequest appends the closing "&amp;". Callers then read
''' results through Form, QueryString and the default ServerVariables property, and Clear must run
''' before the object is reused, because an empty header dictionary is what tells DoIt that a new
''' request line is coming.
''' </summary>
<System.Runtime.InteropServices.ProgId("Request_NET.Request")> Public Class Request

    'converts values from 0 to 15 into hexadecimal values
    Const hexchars As String = "0123456789ABCDEF"

    ''' <summary>
    ''' Query-string fields by name. The raw path fills it through GetKeyValue with decoded values,
    ''' and the listener path copies from HttpListenerRequest.QueryString.
    ''' </summary>
    Private QueryStringCollection As Dictionary(Of String, branelorKeyValuePair)
    Private FormCollection As Dictionary(Of String, branelorKeyValuePair)
    ''' <summary>
    ''' Header name to value. DoIt treats an empty dictionary as meaning that no request line has
    ''' been parsed yet.
    ''' </summary>
    Private VariablesCollection As Dictionary(Of String, String)
    Private sQuery As String
    Private sPage As String
    ''' <summary>
    ''' Body text. ParsePage sets it from the first chunk, and DoIt replaces it with each whole
    ''' later chunk.
    ''' </summary>
    Private sPayload As String

    'Full http request header
    Private sHeader As String
    'GET - Http method
    Private sMethod As String
    ''' <summary>
    ''' Set only through remoteip and read back by ServerVariables("remote_addr").
    ''' </summary>
    Private sRemoteIP As String

    'tail end of last post data call
    Private sPostOrphanTail As String
    'tail end of last query string parse
    Private sQueryOrphanTail As String
    'sum of post data lengths
    Private iTotalContentLength As Integer
    Private bPostDataComplete As Boolean

    'page that will be sent if request is blocked
    Private sBlockedPage As String

    ''' <summary>
    ''' The index passed to New. The shown code uses it only in debug output.
    ''' </summary>
    Private iSocket As Short

    Public Sub New(ByVal iIndex As Short)

        Dim lErrNo As Integer
        Try
            lErrNo = 20
            ' CurrentCultureIgnoreCase lets a lookup such as ServerVariables("content-length")
            ' find a header sent as "Content-Length".
            QueryStringCollection = New Dictionary(Of String, branelorKeyValuePair)(StringComparer.CurrentCultureIgnoreCase)
            lErrNo = 30
            FormCollection = New Dictionary(Of String, branelorKeyValuePair)(StringComparer.CurrentCultureIgnoreCase)
            lErrNo = 40
            VariablesCollection = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            lErrNo = 50
            sPostOrphanTail = ""
            lErrNo = 60
            sQueryOrphanTail = ""
            lErrNo = 80
            iTotalContentLength = 0
            iSocket = iIndex
        Catch ex As Exception
            lErrNo = 100
            ' The failure is only logged. A dictionary left as Nothing makes later member calls
            ' fail.
            hsWritelogEx("dalraTo", "Request Class_Initialize", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Drops the three dictionaries. Any later call that touches them, Clear included, raises
    ''' NullReferenceException, so this must be the object's last call.
    ''' </summary>
    Public Sub Class_Terminate_Renamed()
        QueryStringCollection = Nothing
        FormCollection = Nothing
        VariablesCollection = Nothing
    End Sub

    ''' <summary>
    ''' Empties the parsed data so that DoIt's empty-header check sees a fresh request. The orphan
    ''' tails and the length counter are reset by FlushRequest instead, and the remote IP and socket
    ''' index persist.
    ''' </summary>
    Public Sub Clear()

        QueryStringCollection.Clear()
        FormCollection.Clear()
        VariablesCollection.Clear()

        sHeader = ""
        sPage = ""
        sPayload = ""
        sMethod = ""
        sQuery = ""

    End Sub
    ''' <summary>
    ''' Listener path: fills the form, query-string and header dictionaries straight from
    ''' HttpListener. Unlike ParsePage, it leaves Method, page, Header and Payload untouched. An
    ''' exception stops the filling at that point and is logged only when rtbDebugLog is set.
    ''' </summary>
    Public Sub GetRequest(ByVal Context As System.Net.HttpListenerContext)

        Try

            Dim Request As System.Net.HttpListenerRequest

            Request = Context.Request

            'Get any form data from methods that have a body payload                
            If Request.HttpMethod.ToUpper = "POST" Then

                If Request.ContentType IsNot Nothing AndAlso Request.ContentType.StartsWith("multipart/form-data", StringComparison.Ordinal) Then
                    If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetRequest Multipart")
                    Dim multi As MultipartDecoder = New MultipartDecoder(gDataPath & Slash & "HTML" & Slash & "Cache")
                    Dim decodedForm As HttpForm = multi.Decode(Request.InputStream, Request.ContentType, Request.ContentEncoding, Request.ContentLength64)
                    If Not decodedForm Is Nothing Then
                        For Each kvp As KeyValuePair(Of String, String) In decodedForm.Fields
                            ' For a repeated field name the first value is kept, which is the
                            ' reverse of GetKeyValue, where a later duplicate replaces the earlier
                            ' one.
                            If Not FormCollection.ContainsKey(kvp.Key) Then
                                FormCollection.Add(kvp.Key, New branelorKeyValuePair(kvp.Key, kvp.Value))
                            End If
                        Next
                    End If
                Else
                    Dim sr As System.IO.StreamReader
                    Dim s As String
                    sr = New System.IO.StreamReader(Request.InputStream, True)
                    Try
                        ' The appended "&" closes the last pair, so GetKeyValue parses it now
                        ' instead of returning it as an orphan tail. The tail returned here is
                        ' empty and ignored.
                        s = sr.ReadToEnd & "&"
                        sr.Close()
                        GetKeyValue(s, FormCollection)
                    Finally
                        If Not sr Is Nothing Then
                            sr.Dispose()
                        End If
                    End Try
                End If

            End If

            'Get querystring variables
            If Request.QueryString.HasKeys Then

                For Each sKey As String In Request.QueryString.Keys

                    ' Entries without a name are skipped. Values are stored as HttpListener
                    ' returns them, without Decode.
                    If sKey IsNot Nothing Then
                        Dim qskv As New branelorKeyValuePair
                        qskv.Key = sKey
                        qskv.Value = Request.QueryString.Item(sKey)
                        QueryStringCollection.Add(sKey, qskv)
                    End If

                Next

            End If

            'Get information that is sent by client headers
            VariablesCollection.Add("User-Agent", Request.UserAgent)
            ' Only these two headers are kept on this path, so ServerVariables returns "" for any
            ' other name, Content-Length included.
            VariablesCollection.Add("Host", Request.Headers("host"))

            Request = Nothing 

        Catch ex As Exception
            If rtbDebugLog Then hsWritelogEx("dalraTo Debug", "GetRequest", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Raw-path entry, called once per received chunk. Returns True when the request is complete
    ''' and flushed, and False while POST body data is still expected or after an error.
    ''' </summary>
    Public Function DoIt(ByVal sItemData As String) As Boolean

        Dim lErrNo As Integer

        Try

            lErrNo = 410
            If bTCPDebug Then
                lErrNo = 420
                TCPtsoWriteLine("Request " & iSocket & " DoIt ContentLength=" & iTotalContentLength)
                lErrNo = 430
            End If

            ' An empty header dictionary means this is the first chunk, so ParsePage splits out
            ' the method, page, headers and this chunk's body part. Otherwise the whole chunk is
            ' body text.
            If VariablesCollection.Count = 0 Then
                lErrNo = 100
                ParsePage(sItemData)
            Else
                sPayload = sItemData
            End If

            ' Only the first three characters are compared, so "POST" takes the body path and
            ' every other method is flushed at once.
            If sMethod <> "" AndAlso sMethod.Substring(0, 3) = "POS" Then
                'Add Post data
                AddPostData(sPayload)
                'If total payload received then proccess it
                If PostDataComplete() Then
                    ' Example: with Content-Length 10, a first chunk carrying 6 body characters
                    ' returns False; a next chunk of 4 brings the total to 10, so the request is
                    ' flushed and True is returned.
                    FlushRequest()
                    Return True
                Else
                    'Wait for post data to come in
                    Return False
                End If

            Else
                FlushRequest()
                Return True
            End If

        Catch ex As Exception
            lErrNo = 261
            hsWritelogEx("dalraTo", "Request-Doit", ex.Message)
            Return False
        End Try

    End Function

    Public Function PostDataComplete() As Boolean

        ' Val of the "" returned for a missing header is 0, so a POST without Content-Length
        ' counts as complete after its first chunk. iTotalContentLength counts the characters of
        ' the chunk strings passed to AddPostData.
        PostDataComplete = (iTotalContentLength >= Val(Me.ServerVariables("Content-Length")))
        If bTCPDebug Then TCPtsoWriteLine("PostDataComplete TotalLength=" & iTotalContentLength & ", Content-Length=" & Me.ServerVariables("Content-Length"))

    End Function

    ''' <summary>
    ''' Default property, so request("Host") reads a header. "http_user_agent" and "remote_addr", in
    ''' any case, map to the stored User-Agent header and to the remoteip value. Every other name is
    ''' looked up as a header name, and a missing name, an empty name or a failed lookup gives "".
    ''' </summary>
    Default Public ReadOnly Property ServerVariables(ByVal sVar As String) As String
        Get
            Try
                If sVar <> "" Then
                    Dim sVarLower As String
                    Dim p As Integer
                    sVarLower = sVar.ToLower()
                    If sVarLower = "http_user_agent" Then
                        If VariablesCollection.ContainsKey("User-Agent") Then
                            ServerVariables = VariablesCollection.Item("User-Agent")
                            Exit Property
                        Else
                            ServerVariables = ""
                            Exit Property
                        End If
                    ElseIf sVarLower = "remote_addr" Then
                        If sRemoteIP IsNot Nothing Then
                            ServerVariables = sRemoteIP
                        Else
                            ServerVariables = ""
                        End If
                    Else
                        If VariablesCollection.ContainsKey(sVar) Then
                            ServerVariables = VariablesCollection.Item(sVar)
                        Else
                            ServerVariables = ""
                        End If
                    End If
                Else
                    ServerVariables = ""
                End If
            Catch ex As Exception
                ServerVariables = ""
            End Try
        End Get
    End Property
    Public WriteOnly Property remoteip() As String
        Set(Value As String)
            sRemoteIP = Value
        End Set
    End Property
    Public ReadOnly Property page As String
        Get
            Return sPage
        End Get
    End Property

    Public ReadOnly Property Payload() As String
        Get
            Return sPayload
        End Get
    End Property

    Public ReadOnly Property Header() As String
        Get
            Return sHeader
        End Get
    End Property
    Public ReadOnly Property Query As String
        Get
            Return sQuery
        End Get
    End Property

    'Returns the method used to request the data from the server.
    Public ReadOnly Property Method() As String
        Get
            Return sMethod
        End Get
    End Property


    ''' <summary>
    ''' Returns "" for an unknown key. On the raw path the values are already decoded.
    ''' </summary>
    Public ReadOnly Property QueryString(ByVal sKey As String) As String
        Get
            Dim sValue As String
            Dim lErrNo As Integer
            sValue = ""
            Try
                If QueryStringCollection.ContainsKey(sKey) Then
                    sValue = QueryStringCollection.Item(sKey).Value
                End If

                lErrNo = 30
                If bTCPDebug Then
                    lErrNo = 40
                    TCPtsoWriteLine("Querystring " & sKey & "=" & sValue)
                    lErrNo = 50
                End If

                lErrNo = 20
                QueryString = sValue
            Catch ex As Exception
                QueryString = ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the live dictionary, so a caller's changes alter what QueryString returns
    ''' afterwards.
    ''' </summary>
    Public ReadOnly Property QueryStringCol() As Dictionary(Of String, branelorKeyValuePair)
        Get
            Return QueryStringCollection
        End Get
    End Property

    Public ReadOnly Property Form(ByVal sKey As String) As String
        Get
            Dim sValue As String
            sValue = ""
            Try

                If FormCollection.ContainsKey(sKey) Then
                    sValue = FormCollection.Item(sKey).Value
                End If

                If bTCPDebug Then
                    TCPtsoWriteLine("Form " & sKey & "=" & sValue)
                End If

                Form = sValue
            Catch ex As Exception
                Form = ""
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Returns the live dictionary, so a caller's changes alter what Form returns.
    ''' </summary>
    Public ReadOnly Property FormCol() As Dictionary(Of String, branelorKeyValuePair)
        Get
            Return FormCollection
        End Get
    End Property

    ''' <summary>
    ''' Returns the text after the first blank line. InStr gives the 1-based start of CRLFCRLF, so
    ''' the content begins at 0-based p + 3; for example, "AB" CRLF CRLF "C" gives p = 3, and
    ''' Substring(6) is "C". Without a blank line the result is "".
    ''' </summary>
    Public Function GetContent(ByVal sData As String) As String

        Dim p As Integer

        p = CInt(InStr(sData, vbCrLf & vbCrLf))
        If p = 0 Then
            GetContent = ""
            Exit Function
        End If

        GetContent = sData.Substring(p + 3)

    End Function
    Public Sub ParsePage(ByVal sData As String)

        Dim i As Integer
        Dim j As Integer
        Dim arHeader As String()
        Dim arQuery As String()

        Dim iMax As Integer
        Dim sQueryPrefix As String

        Dim lErrNo As Integer = 0

        Try

            lErrNo = 20
            j = CInt(InStr(sData, vbCrLf))
            lErrNo = 30
            If j = 0 Then
                lErrNo = 40
                Exit Sub
            End If
            lErrNo = 60
            ' The request line is split into method, path and query before anything is decoded.
            sQueryPrefix = sData.Substring(0, j - 1)
            lErrNo = 70
            i = CInt(InStr(sQueryPrefix, " "))
            lErrNo = 80
            If i = 0 Then
                lErrNo = 90
                Exit Sub
            End If
            lErrNo = 110
            sMethod = sQueryPrefix.Substring(0, i - 1)
            lErrNo = 120
            j = CInt(InStrRev(sQueryPrefix, "HTTP/", -1, CompareMethod.Binary))
            lErrNo = 130
            If j = 0 Then
                lErrNo = 140
                Exit Sub
            End If
            lErrNo = 160
            ' For "GET /a?x=1 HTTP/1.1" the space is at i = 4 and "HTTP/" is at j = 12, so
            ' Substring(4, 6) is "/a?x=1". The −2 drops the space before HTTP/.
            sPage = sQueryPrefix.Substring(i, j - i - 2)
            lErrNo = 170
            i = CInt(InStr(sPage, "?"))
            lErrNo = 180
            If i > 0 Then
                lErrNo = 190
                sQueryPrefix = sPage.Substring(i - 1)
                lErrNo = 200
                If bTCPDebug Then
                    lErrNo = 210
                    TCPtsoWriteLine("AddQuery ")
                    lErrNo = 220
                End If
                lErrNo = 230
                ' The query has no trailing "&", so GetKeyValue parses every pair except the last
                ' and returns that one, such as "x=1", as the orphan tail, which FlushRequest adds
                ' later.
                sQueryOrphanTail = GetKeyValue(sQueryPrefix.Substring(1), QueryStringCollection)
                lErrNo = 240
                ' The path is split at a literal "?" before decoding, so an encoded "?" inside the
                ' path stays part of page.
                sPage = Decode(sPage.Substring(0, i - 1))
                lErrNo = 250
            Else
                lErrNo = 260
                sQueryPrefix = ""
                sPage = Decode(sPage)
                lErrNo = 270
            End If
            lErrNo = 280
            sPayload = ""
            lErrNo = 290
            'Assume that there is no payload so header is rest of data
            lErrNo = 300
            'Locate blank line after header
            i = CInt(InStr(j, sData, vbCrLf & vbCrLf))
            ' j still points at "HTTP/" in the request line, which is also its position in sData,
            ' so the header text starts with the HTTP version and the search for the blank line
            ' begins there.
            lErrNo = 310
            If i = 0 Then
                'assume no blank line, just the header
                lErrNo = 320
                sHeader = sData.Substring(j - 1)

                lErrNo = 330
            Else
                'set header
                lErrNo = 340
                sHeader = sData.Substring(j - 1, i - j)

                lErrNo = 350
                'set payload
                If (sData.Length - i - 5) > 0 Then
                    lErrNo = 390
                    ' The body begins four characters after the blank line's first CR, at 0-based
                    ' i + 3. It is kept only when it is longer than two characters, and one
                    ' trailing CRLF is removed.
                    sPayload = sData.Substring(i + 3, sData.Length - i - 3)
                    If sPayload.Substring(sPayload.Length - 2) = vbCrLf Then
                        sPayload = sPayload.Substring(0, sPayload.Length - 2)
                    End If
                    lErrNo = 450
                End If

                lErrNo = 460
            End If

            lErrNo = 470
            arHeader = Split(sHeader, vbCrLf)
            lErrNo = 480
            iMax = arHeader.Length - 1

            lErrNo = 500
            ' Element 0 is the rest of the request line, such as "HTTP/1.1", so the loop starts at
            ' 1.
            For i = 1 To iMax
                Try
                    lErrNo = 510
                    arQuery = Split(arHeader(i), ": ")

                    lErrNo = 520
                    ' Only lines that ": " splits into exactly two parts are stored, so a value
                    ' that itself contains ": " is skipped. A repeated header name makes Add
                    ' throw, and the inner catch keeps the first value.
                    If arQuery.Length - 1 = 1 Then
                        lErrNo = 530
                        VariablesCollection.Add(arQuery(0), arQuery(1))
                        lErrNo = 540
                    End If

                Catch ex As Exception
                End Try
                lErrNo = 550
            Next

        Catch ex As Exception
            lErrNo = 580
            ' Logs the whole chunk text with i and j. Headers stored before the failure remain.
            hsWritelogEx("dalraTo", "ParsePage i=" & i & ",j=" & j & ",len=" & sData.Length & ", Data=" & sData, ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Parses the orphan tails left by AddPostData and ParsePage, closing each with "&amp;" so that
    ''' GetKeyValue treats it as a full pair. It then resets the tails and the content counter so
    ''' that the next request counts from zero. The dictionaries are not cleared here.
    ''' </summary>
    Public Sub FlushRequest()

        If sPostOrphanTail <> "" Then
            GetKeyValue(sPostOrphanTail & "&", FormCollection)
        End If
        If sQueryOrphanTail <> "" Then
            GetKeyValue(sQueryOrphanTail & "&", QueryStringCollection)
        End If
        sPostOrphanTail = ""
        sQueryOrphanTail = ""
        iTotalContentLength = 0

    End Sub
    ''' <summary>
    ''' Adds each complete key=value pair of s to col and returns the segment after the last "&amp;"
    ''' unparsed, as the orphan tail. For example, "a=1&amp;b=2&amp;c" adds a and b and returns "c",
    ''' and a later "=3&amp;" joined onto it yields c=3 with a tail of "".
    ''' </summary>
    Private Function GetKeyValue(ByVal s As String, ByVal col As Dictionary(Of String, branelorKeyValuePair)) As String

        Dim arKeys As String()
        Dim arQuery As String()
        Dim iMax As Integer

        Dim i As Integer

        Dim X As branelorKeyValuePair

        Dim lErrNo As Integer = 20

        If s <> "" Then
            lErrNo = 30
            arKeys = Split(s, "&")
            lErrNo = 40
            iMax = arKeys.Length - 1
            lErrNo = 50
            For i = 0 To iMax - 1
                Try
                    lErrNo = 60
                    ' Segments without "=" are dropped. With several "=" signs, only the text up
                    ' to the second one becomes the value, so "a=b=c" gives "b". Keys are stored
                    ' undecoded, and values are decoded.
                    arQuery = Split(arKeys(i), "=")
                    lErrNo = 70
                    X = New branelorKeyValuePair
                    If arQuery.Length > 1 Then
                        lErrNo = 80
                        With X
                            lErrNo = 90
                            .Key = arQuery(0)
                            lErrNo = 100
                            .Value = Decode(arQuery(1))
                            lErrNo = 110
                        End With
                        ' A repeated key replaces the earlier value.
                        If col.ContainsKey(arQuery(0)) Then
                            lErrNo = 130
                            If bTCPDebug Then
                                lErrNo = 140
                                TCPtsoWriteLine("Duplicate KeyValue New:" & arQuery(0) & " = " & arQuery(1) & ", Old:" & col.Item(arQuery(0)).Value)
                                lErrNo = 150
                            End If
                            col.Remove(arQuery(0))
                        End If
                        lErrNo = 121
                        col.Add(arQuery(0), X)
                        lErrNo = 131
                        If bTCPDebug Then
                            lErrNo = 141
                            TCPtsoWriteLine("KeyValue " & arQuery(0) & " = " & arQuery(1))
                            lErrNo = 151
                        End If
                    End If
                Catch ex As Exception
                End Try
                lErrNo = 160
            Next
            lErrNo = 170

        Else
            lErrNo = 180
            ' Splitting "" yields one empty element while iMax stays 0, so empty input returns "".
            arKeys = Split("", ",")
            lErrNo = 190
        End If
        lErrNo = 240
        X = Nothing
        lErrNo = 200
        Return arKeys(iMax)
    End Function

    ''' <summary>
    ''' Adds the chunk's length toward PostDataComplete and parses the chunk joined to the previous
    ''' tail, so a pair split across two chunks is rejoined before parsing.
    ''' </summary>
    Public Sub AddPostData(ByVal s As String)

        If bTCPDebug Then TCPtsoWriteLine("AddPostData " & s)

        iTotalContentLength = iTotalContentLength + s.Length
        sPostOrphanTail = GetKeyValue(sPostOrphanTail & s, FormCollection)

    End Sub
    ''' <summary>
    ''' URL-decodes: "+" becomes a space, and each run of adjacent %XX escapes is turned into text
    ''' as UTF-8, so multi-byte characters survive. For "a%C3%A9b", "a" is copied, C3 and A9 give
    ''' the bytes 195 and 169, which become "é", and "b" is appended, giving "aéb".
    ''' </summary>
    Public Function Decode(ByVal s As String) As String

        Dim lErrNo As Integer
        Const hexchars As String = "0123456789ABCDEF"

        Dim sBuf As New System.Text.StringBuilder
        Dim i As Integer
        Dim startreplace As Integer
        Dim ichar_rep As Integer
        Dim trans As String
        Dim sTempBuf As String
        Dim bytes As New List(Of Byte)
        Try
            If s = "" Then
                Decode = ""
                Exit Function
            End If
            With sBuf
                lErrNo = 30
                sTempBuf = Replace(s, "+", " ")
                lErrNo = 40
                i = CInt(InStr(sTempBuf, "%"))

                lErrNo = 50
                startreplace = 1

                lErrNo = 90
                ' i is the 1-based position of the next "%", and startreplace is the 1-based
                ' position just after the last escape, so the text between them is copied
                ' unchanged.
                Do While i > 0
                    lErrNo = 140
                    .Append(sTempBuf.Substring(startreplace - 1, i - startreplace))
                    ' Consecutive escapes are gathered as bytes and read together as UTF-8.
                    bytes.Clear()
                    Do
                        lErrNo = 100
                        ' The 0-based index i is the character after "%". A digit not found in
                        ' hexchars counts as −1.
                        ichar_rep = CInt(InStr(hexchars, sTempBuf.Substring(i, 1).ToUpperInvariant())) - 1
                        lErrNo = 110
                        ichar_rep = ichar_rep * 16 + CInt(InStr(hexchars, sTempBuf.Substring(i + 1, 1).ToUpperInvariant())) - 1
                        lErrNo = 120
                        ' Results below 32, which include control bytes and the negative values
                        ' that some non-hex digits produce, become 32, a space.
                        If ichar_rep < 32 Then
                            ichar_rep = 32
                        End If
                        bytes.Add(CByte(ichar_rep))
                        lErrNo = 160
                        startreplace = i + 3
                        lErrNo = 170
                        ' The inner loop continues only while the next "%" starts exactly where
                        ' the last escape ended.
                        i = CInt(InStr(startreplace, sTempBuf, "%"))
                        lErrNo = 180
                    Loop While i = startreplace
                    lErrNo = 130
                    ' Byte runs that are not valid UTF-8 come out as replacement characters.
                    trans = System.Text.Encoding.UTF8.GetString(bytes.ToArray())
                    lErrNo = 150
                    .Append(trans)
                Loop

                lErrNo = 190
                ' Copies the text after the last escape.
                If sTempBuf.Length >= startreplace Then
                    lErrNo = 200
                    .Append(sTempBuf.Substring(startreplace - 1))

                    lErrNo = 210
                End If

                lErrNo = 220
                Decode = .ToString
            End With

        Catch ex As Exception
            lErrNo = 260
            ' A "%" with fewer than two characters after it makes Substring throw, and the whole
            ' string then decodes to "".
            hsWritelog("dalraTo", "Request-Decode")
            sBuf = Nothing
            Return ""
        End Try

    End Function

End Class
