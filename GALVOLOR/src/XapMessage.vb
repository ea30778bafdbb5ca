' Holds one xAP-style text message, either built up for sending or parsed from received text.
' Outgoing text collects in the shared StringBuilder: AddHeader writes the header block, each
' AddSection closes the previous section and opens a new one, AddItem writes key=value lines into
' whichever section is open, and ToXap appends the last closing brace. Incoming text goes through
' FromXap, which fills the header fields and one case-insensitive dictionary per section, indexed
' in parse order through SectionNameDictionary. GetItem, MsgSection and the default property read
' that parsed result, and the Compare methods match a given class or address against the stored
' header fields.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Text
<ProgId("XapMessage_NET.XapMessage")> _
    Public Class XapMessage


    ''' <summary>
    ''' Outgoing message text; only the Add methods write to it, and ToXap reads it without changing
    ''' it, so ToXap can be called more than once.
    ''' </summary>
    Private fs As New StringBuilder
    Private sMsgClass As String
    Private sMsgTarget As String
    Private sMsgSource As String
    Private sMsgUID As String
    ''' <summary>
    ''' One dictionary per parsed section, at the position stored for that section's name in
    ''' SectionNameDictionary; it stays Nothing until FromXap meets its first lone closing brace.
    ''' </summary>
    Private SectionCollection() As Dictionary(Of String, String)
    Private SectionNameDictionary As Dictionary(Of String, Short)
    ''' <summary>
    ''' True once AddSection has opened a section, which tells the next AddSection to close that
    ''' section first; AddHeader clears it.
    ''' </summary>
    Private bSectionAdded As Boolean

    Private bReceivedMessage As Boolean

    Private Sub Class_Initialize_Renamed()
        Try
            ' Section names are looked up ignoring case, so GetItem finds a section whatever
            ' casing the caller uses.
            SectionNameDictionary = New Dictionary(Of String, Short)(StringComparer.CurrentCultureIgnoreCase)

            ' Header fields default to "Unknown", the same text GetItem returns on a miss.
            sMsgTarget = "Unknown"
            sMsgSource = "Unknown"
            sMsgUID = "Unknown"
            sMsgClass = "Unknown"
            bReceivedMessage = False
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "Message ClassInitialize", ex.Message)
        End Try

    End Sub
    ' ====================================
    Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        Try
            Dim i As Integer

            fs = Nothing
            ' SectionCollection is only allocated after FromXap has registered a section, so its
            ' length is read only in that case.
            If bReceivedMessage Then
                SectionNameDictionary = Nothing
                For i = 0 To SectionCollection.Length - 1
                    SectionCollection(i) = Nothing
                Next
            End If
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "Message ClassTerminate", ex.Message)
        End Try

    End Sub
    Public Sub AddHeader()
        Dim sb As StringBuilder

        Try


            sb = fs

            sb.Append(sHead1)

            ' The UID follows sHead1 with no separator, then come the class and source lines, and
            ' a target line only when the target is non-empty.
            sb.Append(sMsgUID)
            sb.Append(vbLf)
            sb.Append("class=")
            sb.Append(sMsgClass)
            sb.Append(vbLf)
            sb.Append("source=")
            sb.Append(sMsgSource)
            sb.Append(vbLf)
            If sMsgTarget <> "" Then
                sb.Append("target=")
                sb.Append(sMsgTarget)
                sb.Append(vbLf)
            End If
            ' This brace closes the header, so later sections start outside any brace, and
            ' bSectionAdded is cleared so that the first AddSection emits no extra "}".
            sb.Append("}")
            sb.Append(vbLf)
            bSectionAdded = False
            sb = Nothing
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "Message AddHeader", ex.Message)
        End Try
    End Sub
    Public Sub AddItem(ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
        With fs
            ' Writes into the section that AddSection opened last, so the caller must open the
            ' section first.
            .Append(sItem)
            .Append("=")
            .Append(sValue)
            .Append(vbLf)
        End With

    End Sub

    Public Sub AddSection(ByVal sSection As String)

        With fs

            ' Only a section that is already open gets closed, so AddHeader, AddSection("a"),
            ' AddItem, AddSection("b") yields a, {, the item, }, b, { on separate lines, and b is
            ' left open for ToXap to close.
            If bSectionAdded Then
                .Append("}")
                .Append(vbLf)
            End If
            .Append(sSection)
            .Append(vbLf)
            .Append("{")
            .Append(vbLf)
            bSectionAdded = True
        End With


    End Sub

    ''' <summary>
    ''' Compares two dot-separated addresses, ignoring case and anything from the first colon on.
    ''' Element by element over the shorter address, "*" on either side matches any one element,
    ''' "&gt;" on either side ends the comparison as a match, and any other mismatch fails it.
    ''' Without a "&gt;", both must have the same element count: "a.*.c" matches "A.b.c", "a.&gt;"
    ''' matches "a.b.c", but "a.b" does not match "a.b.c". An empty argument gives False.
    ''' </summary>
    Public Function CompareAddress(ByVal sItem1 As String, ByVal sItem2 As String) As Boolean

        Dim sArray1() As String
        Dim sArray2() As String
        Dim sList1() As String
        Dim sList2() As String
        Dim i As Integer
        Dim bLenCheck As Boolean
        Dim bLenDifference As Boolean
        Dim iLenCheck As Integer

        Try

            If sItem1 <> "" And sItem2 <> "" Then
                sList1 = Split(sItem1, ":")
                sArray1 = Split(sList1(0).ToLower, ".")
                sList2 = Split(sItem2, ":")
                sArray2 = Split(sList2(0).ToLower, ".")
                iLenCheck = sArray1.Length - 1
                'Determine which of the two addresses has the fewest elements
                If sArray2.Length - 1 < iLenCheck Then
                    iLenCheck = sArray2.Length - 1
                    bLenDifference = False
                Else
                    ' bLenDifference ends True only for equal lengths: a shorter second array sets
                    ' it False above, and a longer one leaves it False here.
                    bLenDifference = (sArray2.Length - 1 = iLenCheck)
                End If
                ' Now check each element of the smallest array against the same element
                ' in the larger array.
                For i = 0 To iLenCheck
                    ' The wildcard only matches when it appears in the smallest
                    ' address.
                    If sArray1(i) = ">" Or sArray2(i) = ">" Then
                        CompareAddress = True
                        Exit Function
                        'array do not both contain the wildcard
                    ElseIf sArray1(i) <> "*" And sArray2(i) <> "*" And sArray1(i).ToLower <> sArray2(i).ToLower Then
                        ' The array elements must match exactly, otherwise the
                        ' comparison fails.
                        CompareAddress = False
                        Exit Function
                    End If
                Next i
                ' If we get here we exhausted all possible comparisons. If both
                ' addresses had the same number of elements and everything
                ' matched up, then they were equivalent. Otherwise they weren't.

                CompareAddress = bLenDifference
            Else
                CompareAddress = False
            End If

        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "Message CompareAddress", ex.Message)
            CompareAddress = False
        End Try

    End Function


    Public Function CompareClass(ByVal sClass As String) As Boolean
        ' Plain case-insensitive equality; no wildcards apply to the class, unlike the address
        ' comparisons.
        Return sClass.ToLower = sMsgClass.ToLower

    End Function
    Public Function CompareSource(ByVal sSource As String) As Boolean
        ' The caller's pattern goes in as the first address; wildcards count on both sides, so
        ' swapping the arguments does not change the result.
        Return CompareAddress(sSource, sMsgSource)

    End Function
    Public Function CompareTarget(ByVal sTarget As String) As Boolean

        Return CompareAddress(sTarget, sMsgTarget)

    End Function
    ''' <summary>
    ''' Parses text whose first line contains "xap-header" in any case; other text leaves the object
    ''' unchanged. Lines before the first lone "}" are header lines, and only the uid, class, source
    ''' and target keys are kept from them. Each lone "}" starts a new section named by the
    ''' following line, and the "{" after that name has no "=", so it is skipped. Errors, including
    ''' a repeated section name or a repeated key in a section, are logged and stop parsing there,
    ''' keeping what was already read. Earlier section names are not cleared between calls.
    ''' </summary>
    Public Sub FromXap(ByVal sRawMessage As String)
        ' If message is empty or incomplete, just return empty handed.

        Dim sMessage() As String
        Dim iCurSection As Short
        Dim iLineCount As Short
        Dim iPos As Integer
        Dim sLine As String
        Dim sKey As String
        Dim sValue As String

        Try

            If sRawMessage = "" Then Exit Sub
            sMessage = Split(sRawMessage, vbLf)
            If InStr(1, sMessage(0), "xap-header", vbTextCompare) = 0 Then Exit Sub
            ' go through each line of message
            iLineCount = 2

            ' -1 marks the header part; the header's own closing brace moves it to 0 for the first
            ' section.
            iCurSection = -1
            While iLineCount <= sMessage.Length - 1
                If sMessage(iLineCount) = "}" Then
                    iCurSection = iCurSection + 1
                    iLineCount = iLineCount + 1
                    ' Text ending in a newline splits into a final empty element, so the last "}"
                    ' registers one more section whose name is empty; MsgSection leaves that last
                    ' name out.
                    SectionNameDictionary.Add(sMessage(iLineCount).ToLower, iCurSection)

                    ReDim Preserve SectionCollection(iCurSection)
                    SectionCollection(iCurSection) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                    bReceivedMessage = True
                Else
                    sLine = sMessage(iLineCount)
                    ' InStr is 1-based, so for "class=x.y" iPos is 6: Substring(0, 5) gives
                    ' "class" and Substring(6) gives "x.y". Only the first "=" splits the line, so
                    ' values may contain "=".
                    iPos = InStr(sLine, "=")
                    ' if no section header then get header info
                    If iCurSection < 0 Then
                        If iPos > 0 Then
                            sKey = Trim(sLine.Substring(0, iPos - 1)).ToLower
                            sValue = Trim(sLine.Substring(iPos))

                            If sKey = "uid" Then
                                sMsgUID = sValue
                            ElseIf sKey = "class" Then
                                sMsgClass = sValue

                            ElseIf sKey = "source" Then
                                sMsgSource = sValue
                            ElseIf sKey = "target" Then
                                sMsgTarget = sValue

                            End If
                        End If
                    Else  ' done with header info and against constant section info
                        If iPos > 0 Then
                            ' Section keys keep their case, unlike header keys, but the section
                            ' dictionary compares them ignoring case anyway.
                            sKey = Trim(sLine.Substring(0, iPos - 1))
                            sValue = Trim(sLine.Substring(iPos))

                            SectionCollection(iCurSection).Add(sKey, sValue)

                        End If
                    End If
                End If
                iLineCount = iLineCount + 1
            End While
        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "From XAP", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Both the section name and the item name are matched ignoring case. Any miss or error returns
    ''' "Unknown", so a stored value of "Unknown" looks the same as a missing one.
    ''' </summary>
    Public Function GetItem(ByVal sSection As String, ByVal sItem As String) As String

        Dim iSection As Short
        Try
            If SectionNameDictionary.ContainsKey(sSection) Then
                iSection = SectionNameDictionary.Item(sSection)
                If SectionCollection(iSection).ContainsKey(sItem) Then
                    GetItem = SectionCollection(iSection).Item(sItem)
                Else
                    GetItem = "Unknown"
                End If

            Else
                GetItem = "Unknown"
            End If


        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "GetItem", ex.Message)
            GetItem = "Unknown"
        End Try

    End Function
    Private Sub ShowCollection(ByVal iSection As Short)
        For Each kvp As KeyValuePair(Of String, String) In SectionCollection(iSection)
        Next
    End Sub

    Public Function Init(ByVal sMessage As String) As Short

    End Function

    Public Property MsgClass() As String
        Get
            MsgClass = sMsgClass
        End Get
        Set(ByVal Value As String)
            sMsgClass = Value
        End Set
    End Property


    Public Property msgSource() As String

        Get
            msgSource = sMsgSource
        End Get
        Set(ByVal Value As String)
            sMsgSource = Value
        End Set
    End Property


    Public Property MsgTarget() As String
        Get
            MsgTarget = sMsgTarget
        End Get
        Set(ByVal Value As String)
            sMsgTarget = Value
        End Set
    End Property

    Public Property MsgUID() As String
        Get
            MsgUID = sMsgUID
        End Get
        Set(ByVal Value As String)
            sMsgUID = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the lowercased section names in the dictionary's enumeration order, then drops the
    ''' last one, which is the empty name FromXap registers for a trailing newline. For text ending
    ''' in "}", "bsc.state", "{", "level=5", "}" and a final newline, the result is {"bsc.state"}.
    ''' With no sections it returns one empty string.
    ''' </summary>
    ReadOnly Property MsgSection() As String()
        Get
            Dim sAllSections() As String
            Dim iElement As Short = 0

            If SectionNameDictionary.Count = 0 Then
                ReDim Preserve sAllSections(0)
                sAllSections(0) = ""
            Else


                For Each Section As String In SectionNameDictionary.Keys
                    ReDim Preserve sAllSections(iElement)
                    sAllSections(iElement) = Section
                    iElement += 1
                Next
                ReDim Preserve sAllSections(sAllSections.Length - 2)
            End If
            MsgSection = sAllSections

        End Get
    End Property
    ''' <summary>
    ''' The index is a section's parse-order position, matching the values in SectionNameDictionary;
    ''' an index out of range, or reading before any message is parsed, yields Nothing instead of an
    ''' exception.
    ''' </summary>
    Default ReadOnly Property msgCollection(ByVal index As Short) As Dictionary(Of String, String)
        Get
            Try
                msgCollection = SectionCollection(index)

            Catch ex As Exception
                msgCollection = Nothing
            End Try
        End Get
    End Property

    Public Sub Reset_Renamed()
    End Sub

    ''' <summary>
    ''' Appends the "}" that closes the last section opened by AddSection, without changing fs
    ''' itself.
    ''' </summary>
    Public Function ToXap() As String
        ' return the entire message back


        ToXap = fs.ToString & "}" & vbLf

    End Function

End Class
