' Converts between strings and Base64 text using the standard alphabet, treating each character as
' one code page 1252 byte. Encode64 pads the input to a multiple of three bytes, maps each 24-bit
' group to four characters, and breaks the output into 72-character lines with CR LF. Decode64
' strips line breaks, maps each four characters back to three bytes, and drops one trailing byte
' per '=' pad. Both functions use masks and powers of two in place of shifts.
Imports System.Text

Module Enc64
    ''' <summary>
    ''' Masks for the four 6-bit fields of a 24-bit group, from high to low: 16515072 is 63 times
    ''' 2^18, 258048 is 63 times 2^12, and 4032 is 63 times 64.
    ''' </summary>
    Private Const clOneMask As Integer = 16515072
    Private Const clTwoMask As Integer = 258048
    Private Const clThreeMask As Int16 = 4032
    Private Const clFourMask As Int16 = 63

    ''' <summary>
    ''' Masks for the three bytes of a 24-bit group, from high to low.
    ''' </summary>
    Private Const clHighMask As Integer = 16711680
    Private Const clMidMask As Integer = 65280
    Private Const clLowMask As Int16 = 255

    Private Const cl2Exp18 As Integer = 262144
    Private Const cl2Exp12 As Int16 = 4096
    Private Const cl2Exp6 As Int16 = 64

    Private Const cl2Exp8 As Int16 = 256
    Private Const cl2Exp16 As Integer = 65536

    Public Function Encode64(ByVal sString As String) As String

        'line length is always a multiple of 4 characters
        'Bytes in sString are interpreted as follows:
        'byte One - bits 3-8
        'byte Two - bits 1-8
        'byte Three - bits 1-2

        Dim bConversionTable(0 To 63) As Byte
        Dim abTwelve() As Byte, bLast_n_Bytes() As Byte
        Dim iPadLength_n_4, iLen_sString, iBytesProcessed, iCharCount, iLenOut As Integer
        Dim lThree1(255) As Integer
        Dim lThree2(255) As Integer
        Dim iBlock As Integer
        Dim lPtr As Integer
        Dim lPtr2 As Integer

        'set up Conversion table
        For iCharCount = 0 To 63
            If iCharCount >= 0 And iCharCount <= 25 Then
                bConversionTable(iCharCount) = Asc("A") + iCharCount
            ElseIf iCharCount >= 26 And iCharCount <= 51 Then
                bConversionTable(iCharCount) = Asc("a") + iCharCount - 26
            ElseIf iCharCount >= 52 And iCharCount <= 61 Then
                ' Values 52 to 61 become 48 to 57, the ASCII digits 0 to 9.
                bConversionTable(iCharCount) = iCharCount - 4
            ElseIf iCharCount = 62 Then
                bConversionTable(iCharCount) = Asc("+")
            ElseIf iCharCount = 63 Then
                bConversionTable(iCharCount) = Asc("/")
            End If
        Next

        'easier to create this table than to perform shift operations
        For iCharCount = 0 To 255
            lThree1(iCharCount) = iCharCount * &H100
            lThree2(iCharCount) = iCharCount * &H10000
        Next

        ' The pad count is 0, 1 or 2. It is kept so the same number of trailing output characters
        ' can be turned into '=' later.
        iPadLength_n_4 = sString.Length Mod 3
        If iPadLength_n_4 <> 0 Then
            iPadLength_n_4 = 3 - iPadLength_n_4
            sString = sString & New String(Chr(0), iPadLength_n_4)    'pad with chr(0)
        End If

        abTwelve = Encoding.GetEncoding(1252).GetBytes(sString)

        ' Four output characters per three input bytes; for example, 6 bytes give 8.
        iLen_sString = (((abTwelve.Length - 1) + 1) \ 3) * 4 'this is the length of the resulting string

        iCharCount = iLen_sString \ 72 'how many newlines will be added?
        ' iLenOut is the last index, counting two extra bytes for each full 72-character line. For
        ' example, 72 characters give 1*2+72-1 = 73, which leaves room for the CR LF. Empty input
        ' gives -1 and an empty array, and the loop below does not run.
        iLenOut = iCharCount * 2 + iLen_sString - 1 'adjust for newlines at every 72nd character
        ReDim bLast_n_Bytes(iLenOut)

        iBytesProcessed = 0
        For lPtr = LBound(abTwelve) To (abTwelve.Length - 1) Step 3
            ' Example: "M" padded to 77,0,0 makes the block 5046272. Its fields are 19, 16, 0 and
            ' 0, giving "TQAA", which the padding step turns into "TQ==".
            iBlock = lThree2(abTwelve(lPtr)) + lThree1(abTwelve(lPtr + 1)) + abTwelve(lPtr + 2)
            iCharCount = iBlock And clOneMask
            bLast_n_Bytes(lPtr2) = bConversionTable(iCharCount \ cl2Exp18)

            iCharCount = iBlock And clTwoMask
            bLast_n_Bytes(lPtr2 + 1) = bConversionTable(iCharCount \ cl2Exp12)

            iCharCount = iBlock And clThreeMask
            bLast_n_Bytes(lPtr2 + 2) = bConversionTable(iCharCount \ cl2Exp6)

            bLast_n_Bytes(lPtr2 + 3) = bConversionTable(iBlock And clFourMask)

            ' iBytesProcessed counts the characters on the current line. At 68, this group brings
            ' the line to 72, so CR LF follows and the counter restarts.
            If iBytesProcessed = 68 Then
                bLast_n_Bytes(lPtr2 + 4) = 13 'add chr(13)
                bLast_n_Bytes(lPtr2 + 5) = 10 'add chr(10)
                iBytesProcessed = 0
                lPtr2 = lPtr2 + 6
            Else
                iBytesProcessed = iBytesProcessed + 4
                lPtr2 = lPtr2 + 4
            End If
        Next

        ' When the output ends exactly on a line break, iLenOut steps back over the CR LF so the
        ' padding lands on the last data characters. The CR LF bytes stay in the returned string.
        If iLenOut >= 0 AndAlso bLast_n_Bytes(iLenOut) = 10 Then 'fix ending
            iLenOut = iLenOut - 2
        End If

        If iPadLength_n_4 = 1 Then    'change last "A"s to "=" ?
            bLast_n_Bytes(iLenOut) = Asc("=")
        ElseIf iPadLength_n_4 = 2 Then
            bLast_n_Bytes(iLenOut) = Asc("=")
            bLast_n_Bytes(iLenOut - 1) = Asc("=")
        End If

        Return Encoding.ASCII.GetString(bLast_n_Bytes)

    End Function

    Public Function Decode64(ByVal sString As String) As String
        'line length is always a multiple of 4 characters
        'Bytes in sString are interpreted as follows:
        'byte One - bits 3-8
        'byte Two - bits 1-8
        'byte Three - bits 1-2

        'bytes are divided into sections of 6 bits and reassembled into three separate bytes
        Dim bConversionTable(0 To 255) As Byte
        Dim iPadLength_n_4 As Int16
        Dim abFour() As Byte, abTwelve() As Byte
        Dim iLenString, iBytesProcessed, iBytesFound As Integer
        Dim lThree1(63) As Integer
        Dim lThree2(63) As Integer
        Dim lThree3(63) As Integer
        Dim iBlock As Integer
        Dim lPtr As Integer
        Dim sTemp As String

        Try

            ' Line breaks are removed before the length check, so wrapped and unwrapped input
            ' decode alike.
            sString = Replace(sString, vbCr, vbNullString)
            sString = Replace(sString, vbLf, vbNullString)

            ' Input whose length is not a multiple of 4 returns an empty string rather than a
            ' partial result.
            iBytesFound = sString.Length Mod 4
            If iBytesFound <> 0 Then
                Decode64 = ""
                Exit Function
            End If

            'set up Conversion table
            If InStrRev(sString, "==") <> 0 Then
                iPadLength_n_4 = 2
            ElseIf InStrRev(sString, "=") <> 0 Then
                iPadLength_n_4 = 1
            End If

            For iBytesFound = 0 To 255
                If iBytesFound >= Asc("A") And iBytesFound <= Asc("Z") Then
                    bConversionTable(iBytesFound) = iBytesFound - Asc("A")
                ElseIf iBytesFound >= Asc("a") And iBytesFound <= Asc("z") Then
                    ' Asc("G") is 71, so 'a' (97) maps to 26. '=' and any other byte not listed
                    ' here stay 0.
                    bConversionTable(iBytesFound) = iBytesFound - Asc("G")
                ElseIf iBytesFound >= Asc("0") And iBytesFound <= Asc("9") Then
                    bConversionTable(iBytesFound) = iBytesFound + 4
                ElseIf iBytesFound = Asc("+") Then
                    bConversionTable(iBytesFound) = 62
                ElseIf iBytesFound = Asc("/") Then
                    bConversionTable(iBytesFound) = 63
                End If
            Next
            For iBytesFound = 0 To 63
                lThree1(iBytesFound) = iBytesFound * 64
                lThree2(iBytesFound) = iBytesFound * &H1000
                lThree3(iBytesFound) = iBytesFound * &H40000
            Next

            abFour = Encoding.GetEncoding(1252).GetBytes(sString)
            ReDim abTwelve(((abFour.Length - 1) + 1) \ 4 * 3 - 1)

            For lPtr = 0 To (abFour.Length - 1) Step 4

                ' Example: "TQ==" gives 19, 16, 0 and 0, so the block is 19*262144 + 16*4096 =
                ' 5046272. That yields the bytes 77, 0 and 0, and dropping two pad bytes leaves
                ' "M".
                iBlock = lThree3(bConversionTable(abFour(lPtr))) + lThree2(bConversionTable(abFour(lPtr + 1))) + lThree1(bConversionTable(abFour(lPtr + 2))) + bConversionTable(abFour(lPtr + 3))
                iBytesFound = iBlock And clHighMask
                abTwelve(iBytesProcessed) = iBytesFound \ cl2Exp16
                iBytesFound = iBlock And clMidMask
                abTwelve(iBytesProcessed + 1) = iBytesFound \ cl2Exp8
                abTwelve(iBytesProcessed + 2) = iBlock And clLowMask
                iBytesProcessed = iBytesProcessed + 3
            Next

            sTemp = Encoding.GetEncoding(1252).GetString(abTwelve)
            If iPadLength_n_4 <> 0 Then sTemp = sTemp.Substring(0, sTemp.Length - iPadLength_n_4)
            Decode64 = sTemp
        Catch Ex As Exception
            Common.hsWritelogEx("dalraTo", "DecodeBase64", Ex.Message)
            Decode64 = ""
        End Try
    End Function

End Module
