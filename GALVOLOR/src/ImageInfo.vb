' Identifies a PNG, GIF, BMP or JPEG file from its leading bytes and extracts its pixel width,
' height and colour depth. ReadImageInfo resets the fields once the file has opened, reads the
' whole file into memory, then tests each signature in turn, and the read-only properties expose
' the result. Any exception, such as indexing past the end of a short file, is logged and leaves
' the fields as far as they had been set.
Imports System.Runtime.InteropServices
Imports System.IO

<ProgId("ImageInfo_NET.ImageInfo")> Public Class ImageInfo
    ' Buffer-Size for enough header information at the beginning of the file
    Const BUFFERSIZE As Integer = 65535

    Public Enum eImageType
        itUNKNOWN
        itGIF
        itJPEG
        itPNG
        itBMP
    End Enum

    Private m_Width As Integer
    Private m_Height As Integer
    Private m_Depth As Byte
    Private m_ImageType As eImageType

    Public ReadOnly Property WIDTH() As Integer
        Get
            Return m_Width
        End Get
    End Property
    Public ReadOnly Property HEIGHT() As Integer
        Get
            Return m_Height
        End Get
    End Property
    Public ReadOnly Property Depth() As Byte
        Get
            Return m_Depth
        End Get
    End Property
    Public ReadOnly Property ImageType() As eImageType
        Get
            Return m_ImageType
        End Get
    End Property

    Public Sub ReadImageInfo(ByVal sFileName As String)
        Dim Stage As Integer
        Dim x As Integer

        Try
        Using FS As New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim lPos As Integer = 0
            Dim zLen As Integer = FS.Length

            ' Sized to the whole file rather than BUFFERSIZE; an empty file gives an empty array,
            ' so the first signature test throws and the error is logged.
            Dim Buffer(0 To FS.Length - 1) As Byte

            Stage = 20
            m_Width = 0
            Stage = 30
            m_Height = 0
            Stage = 40
            m_Depth = 0
            Stage = 50
            m_ImageType = eImageType.itUNKNOWN

            Stage = 60

            Stage = 70

            Stage = 80

            Stage = 90

            ' Read may return fewer bytes than requested, so reading continues at the advancing
            ' offset until the whole file is in or the stream reports its end.
            While zLen > 0
                Dim PartLen As Integer
                PartLen = FS.Read(Buffer, lPos, zLen)
                If PartLen = 0 Then Exit While
                lPos += PartLen
                zLen -= PartLen
            End While

            FS.Close()

            Stage = 100
            ' The signatures start with different bytes (0x89, 'G', 'B'), so at most one of these
            ' separate If blocks can match.
            If (Buffer(0) = &H89) And (Buffer(1) = &H50) And (Buffer(2) = &H4E) Then
                ' PNG Magic: 0x89 PNG
                Stage = 110
                m_ImageType = eImageType.itPNG
                Stage = 120
                ' Byte 25 is the IHDR colour type and byte 24 the bits per sample; depth is bits
                ' per sample times channels, so type 2 at 8 bits gives 24 and type 6 gives 32.
                Select Case Buffer(25)
                    Case 0 ' Grayscale Image
                        Stage = 130
                        m_Depth = Buffer(24)
                        Stage = 140
                    Case 2 ' TrueColor-Image
                        Stage = 150
                        m_Depth = Buffer(24) + Buffer(24) + Buffer(24)
                        Stage = 160
                    Case 3 ' Paletted-Image
                        Stage = 170
                        m_Depth = Buffer(24)
                        Stage = 180
                    Case 4 ' Grayscale + Alphachannel 
                        Stage = 190
                        m_Depth = Buffer(24) + Buffer(24)
                        Stage = 200
                    Case 6 ' TrueColor + Alphachannel
                        Stage = 210
                        m_Depth = Buffer(24) + Buffer(24) + Buffer(24) + Buffer(24)
                        Stage = 220
                    Case Else
                        Stage = 230
                        m_ImageType = eImageType.itUNKNOWN
                        Stage = 240
                End Select

                Stage = 250
                If m_ImageType <> eImageType.itUNKNOWN Then
                    Stage = 260
                    ' IHDR width and height are big-endian at 16-19 and 20-23; Mult combines their
                    ' two low-order bytes.
                    m_Width = Mult(Buffer(19), Buffer(18))
                    Stage = 270
                    m_Height = Mult(Buffer(23), Buffer(22))
                    Stage = 280
                End If

                Stage = 290

            End If

            Stage = 300
            If (Buffer(0) = &H47) And (Buffer(1) = &H49) And (Buffer(2) = &H46) Then
                ' GIF_MARKER: "GIF"
                Stage = 310
                m_ImageType = eImageType.itGIF
                Stage = 320
                ' GIF stores the screen size little-endian at 6-9; the low three bits of packed
                ' byte 10 plus one give bits per colour, so 0xF7 gives 8.
                m_Width = Mult(Buffer(6), Buffer(7))
                Stage = 330
                m_Height = Mult(Buffer(8), Buffer(9))
                Stage = 340
                m_Depth = (Buffer(10) And &H7) + 1
                Stage = 350

            End If

            'BMP 
            Stage = 360
            If (Buffer(0) = &H42) And (Buffer(1) = &H4D) Then  ' BMP_MARKER: "BM" 
                Stage = 370
                m_ImageType = eImageType.itBMP
                Stage = 380
                ' Combines the low two bytes of the little-endian info-header width at 18 and
                ' height at 22; byte 28 is the low byte of the bits-per-pixel field.
                m_Width = Mult(Buffer(18), Buffer(19))
                Stage = 390
                m_Height = Mult(Buffer(22), Buffer(23))
                Stage = 400
                m_Depth = Buffer(28)
                Stage = 410
            End If

            Stage = 420
            If m_ImageType = eImageType.itUNKNOWN Then
                '   JPEG
                '      Possible JPEG Start-Markers,, Bytes 0..1 (see loop below)
                '      Com-Marker in Byte 2
                '      Other Markers:
                '         APPn-Markers (4 bit value in LSB of 2nd byte)
                '      Possible JPEG Start-Markers,, Bytes 0..1
                '         (Sometimes other Markers are the first two bytes,
                '         so we try to find the first possible start marker)
                Stage = 430
                Do
                    Stage = 440
                    ' Searches from offset 0 for FF D8 FF and gives up at 65525, so a start marker
                    ' lying later, or none at all, leaves the type unknown.
                    If ((Buffer(x) = &HFF) And (Buffer(x + 1) = &HD8) And (Buffer(x + 2) = &HFF)) Or (x >= 65525) Then Exit Do
                    Stage = 450
                    x += 1
                    Stage = 460
                Loop
                Stage = 470
                ' Skipping FF D8 puts x on the FF that opens the next marker.
                x += 2
                Stage = 480
                If x >= 65525 Then
                    Exit Sub
                End If
                Stage = 490
                While True 'Do forever...
                    Stage = 500
                    Do
                        Stage = 510
                        ' A marker is an FF not followed by another FF, since runs of FF are fill
                        ' bytes.
                        If (Buffer(x) = &HFF) And (Not (Buffer(x + 1) = &HFF)) Then Exit Do
                        Stage = 520
                        x += 1
                        Stage = 530
                        If (x >= 65525) Then
                            Exit Sub
                        End If
                        Stage = 540
                    Loop

                    Stage = 550
                    x += 1
                    Stage = 560
                    ' x is on the marker code; 0xC0-0xCF minus 0xC4, 0xC8 and 0xCC are the SOFn
                    ' frame headers that hold the size, and any other code is skipped as a
                    ' segment.
                    Select Case (Buffer(x) - 192)
                        Case 0, 1, 2, 3, 5, 6, 7, 9, 10, 11, 13, 14, 15
                            Stage = 570
                            Exit While
                        Case Else
                    End Select
                    Stage = 590
                    ' The big-endian segment length counts its own two bytes, so x ends on the
                    ' segment's last byte: code at 3 with length 16 moves x to 19, and the search
                    ' finds the next FF at 20.
                    x += Mult(Buffer(x + 2), Buffer(x + 1))
                    Stage = 600
                    If x >= 65525 Then
                        Exit Sub
                    End If
                    Stage = 610
                End While

                Stage = 620
                m_ImageType = eImageType.itJPEG
                Stage = 630
                ' After the code come the length at x+1..2, precision at x+3, height at x+4..5 and
                ' width at x+6..7 big-endian, and the component count at x+8, so three components
                ' give 24.
                m_Height = Mult(Buffer(x + 5), Buffer(x + 4))
                Stage = 640
                m_Width = Mult(Buffer(x + 7), Buffer(x + 6))
                Stage = 650
                m_Depth = Buffer(x + 8) * 8
                Stage = 660

            End If

        End Using
        Catch ex As Exception
            Stage = 680
            Common.hsWritelogEx("dalraTo", "ReadImageInfo file " & sFileName, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a 16-bit value, e.g. Mult(&amp;H20, &amp;H03) = &amp;H320 = 800; callers swap the
    ''' arguments to read big-endian fields.
    ''' </summary>
    Private Function Mult(ByVal lsb As Byte, ByVal msb As Byte) As Integer
        Return lsb Or (CInt(msb) << 8)
    End Function
End Class
