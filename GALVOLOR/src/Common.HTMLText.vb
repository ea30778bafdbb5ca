' Turns HTML-bearing text into plain values. StripHTML drops tags and non-breaking-space entities,
' WriteOption builds one option element for a select list, and MakeNumber pulls the first number
' out of free text. The three functions share no state and can be called in any order. Each
' catches its own exceptions, logs the message through hsWritelogEx and returns a fallback value
' instead of throwing.
Partial Module Common

    ''' <summary>
    ''' Example: "a&lt;b&gt;c&amp;nbsp;" first loses the entity; then "&lt;b&gt;" is found at 2 with
    ''' "&gt;" at 4, and the text before 2 and after 4 joins to "ac". An opener of one form may be
    ''' closed by the other form, whichever closer comes first.
    ''' </summary>
    Public Function StripHTML(ByVal strText As String) As String
        Dim intPosStart As Integer
        Dim intPosEnd As Integer
        Dim intPos2 As Integer
        Dim strTemp2 As String
        Dim intLine As Integer
        Try
            intLine = 20
            ' The full "&nbsp;" is removed first; removing the bare "&nbsp" first would leave its
            ' ";" behind. Both matches ignore case.
            strTemp2 = Replace(Replace(strText, "&nbsp;", "", , , CompareMethod.Text), "&nbsp", "", , , CompareMethod.Text)
            intLine = 30
            ' Each pass removes the earliest tag, either "<...>" or "&lt;...&gt;". The loop stops
            ' when no opening marker remains or an opening marker has no close after it; the text
            ' from there on is kept as is.
            While True
                intLine = 40
                intPosStart = InStr(1, strTemp2, "<", CompareMethod.Binary)
                intLine = 50
                intPos2 = InStr(1, strTemp2, "&lt;", CompareMethod.Text)
                intLine = 60
                If intPosStart = 0 Then
                    intLine = 70
                    intPosStart = intPos2
                    intLine = 80
                ElseIf intPos2 < intPosStart And intPos2 > 0 Then
                    intLine = 90
                    intPosStart = intPos2
                    intLine = 100
                End If
                intLine = 110
                If intPosStart > 0 Then
                    intLine = 120
                    intPosEnd = InStr(intPosStart + 1, strTemp2, ">", CompareMethod.Binary)
                    intLine = 130
                    intPos2 = InStr(intPosStart + 1, strTemp2, "&gt;", CompareMethod.Text)
                    intLine = 140
                    If intPosEnd = 0 Then
                        intLine = 150
                        If intPos2 > 0 Then
                            intLine = 160
                            ' InStr is 1-based, so adding 3 points at the ";" of "&gt;". That lets
                            ' the 0-based Substring below start just after it.
                            intPosEnd = intPos2 + 3
                            intLine = 170
                        End If
                        intLine = 180
                    ElseIf intPos2 < intPosEnd And intPos2 > 0 Then
                        intLine = 190
                        intPosEnd = intPos2 + 3
                        intLine = 200
                    End If
                    intLine = 210
                    If intPosEnd > 0 Then
                        intLine = 220
                        ' intPosEnd is the 1-based index of the closer's last character, which
                        ' equals the 0-based index just after it, so Substring(intPosEnd) keeps
                        ' only what follows the tag.
                        If intPosStart = 1 Then
                            intLine = 230
                            strTemp2 = strTemp2.Substring(intPosEnd)
                            intLine = 240
                        Else
                            ' A tag that ends the string leaves only the text before it.
                            If intPosEnd < strTemp2.Length Then
                                intLine = 250
                                strTemp2 = strTemp2.Substring(0, intPosStart - 1) & strTemp2.Substring(intPosEnd)
                                intLine = 260
                            Else
                                intLine = 270
                                strTemp2 = strTemp2.Substring(0, intPosStart - 1)
                                intLine = 280
                            End If
                        End If
                        intLine = 290
                    Else
                        intLine = 300
                        Exit While
                    End If
                    intLine = 320
                Else
                    intLine = 330
                    Exit While
                End If
                intLine = 350
            End While
            intLine = 360
            Return strTemp2
        Catch ex As Exception
            intLine = 380
            hsWritelogEx("dalraTo", "StripHTML Error", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds "&lt;option value='X'&gt;Label" with no closing tag, where X is Label with every
    ''' space removed; "selected " is added when that space-free value equals SelectedValue.
    ''' Example: Label "New York" with SelectedValue "NewYork" gives "&lt;option selected
    ''' value='NewYork'&gt;New York". Label goes into the markup as is.
    ''' </summary>
    Public Function WriteOption(ByVal Label As String, ByVal SelectedValue As String) As String
        Dim Temp As String
        Dim strValue As String
        Dim intLine As Integer
        Try
            Using sf As New FastString()
                intLine = 20
                With sf
                    Temp = Replace(Label, " ", "")
                    intLine = 30
                    .Add("<option ")
                    intLine = 40
                    If Temp = SelectedValue Then
                        intLine = 50
                        .Add("selected ")
                        intLine = 60
                    End If
                    intLine = 70
                    .Add("value='")
                    intLine = 80
                    .Add(Temp)
                    intLine = 90
                    .Add("'>")
                    intLine = 100
                    .Add(Label)
                    strValue = .Value
                    .Dispose()
                End With
            End Using
            Return strValue
        Catch ex As Exception
            intLine = 120
            hsWritelogEx("dalraTo", "WriteOption", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first number found in Data as text, or "0" when Data is empty, holds no number,
    ''' or an error is logged.
    ''' </summary>
    Public Function MakeNumber(ByVal Data As String) As String
        Dim intStart, Length As Integer
        Dim CharLen As Integer = -1
        Dim CurChar As String
        Dim X, NumCharPos As Integer
        Try
            If Data = "" Then Return "0"
            ' A number starts at the first digit, or at a decimal mark (RTData.rtsDecimal) or
            ' minus sign directly followed by a digit. NumCharPos records how many characters from
            ' that start are known to be numeric.
            For X = 0 To Data.Length - 1
                CurChar = Data.Substring(X, 1)
                If IsNumeric(CurChar) Then
                    CharLen = X
                    NumCharPos = 1
                    Exit For
                End If
                If (CurChar = RTData.rtsDecimal Or CurChar = "-") AndAlso X < Data.Length - 1 Then
                    If IsNumeric(Data.Substring(X + 1, 1)) Then
                        CharLen = X
                        NumCharPos = 2
                        Exit For
                    End If
                End If
            Next
            If CharLen = -1 Then Return "0"
            intStart = 20
            Length = Data.Length - CharLen
            ' When those starting characters run to the end of Data, they are the whole result;
            ' for example, "x-5" gives "-5".
            If Length = NumCharPos Then
                Return Data.Substring(CharLen, NumCharPos)
            Else
                ' The candidate grows one character at a time, and the last length that IsNumeric
                ' accepts is kept, trimmed. Example: "Qty 42 pcs" starts at index 4; "42" and "42
                ' " pass and "42 p" fails, so "42 " is trimmed to "42".
                For X = 2 To Length
                    If Not IsNumeric(Data.Substring(CharLen, X)) Then Return Data.Substring(CharLen, X - 1).Trim
                Next
                ' Reached only when every prefix up to the end of Data is numeric.
                Return Data.Substring(CharLen, Length).Trim()
            End If
        Catch ex As Exception
            intStart = 160
            hsWritelogEx("dalraTo", "Make Number", ex.Message)
            Return "0"
        End Try
    End Function
End Module
