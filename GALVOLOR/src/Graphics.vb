' Renders small JPEG images for an HTML interface under the data path's HTML\dalraTo folder:
' captioned buttons, captioned thumbnails, and text panels for a run list and an inhibit list.
' Each routine opens a background image through a FileStream and scales it into a new Bitmap of
' fixed size. It then draws a filled rectangle and text with GDI+ and writes the result through
' SaveBitmap as JPEG. Failures are caught and logged; the two list routines return a web path
' (forward slashes, rooted at the HTML folder) or an empty string. The run list rotates file names
' through the shared iRunList counter, and the inhibit list alternates between two files chosen by
' last write time.
#Region "Imports"
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports System.Security.Cryptography
#End Region
Module Graphics
    ''' <summary>
    ''' Shared across calls to MakeRunlist and kept in the range 0 to 4 by the Mod 5 step there; it
    ''' starts at 0, so the first run list written is runlist0.jpg.
    ''' </summary>
    Private iRunList As Int16
    ''' <summary>
    ''' Builds a 108x46 button from Buttons\Button.jpg with sName as its caption; the output name
    ''' comes from sFilenameIn, or from sName when that is empty.
    ''' </summary>
    Public Sub MakeControl(ByVal sName As String, Optional ByVal sFilenameIn As String = "")
        Dim sFilename As String = ""
        Dim sFilenameOut As String
        Dim sNameout As String
        Dim sButtonsPath As String
        Dim iPath As String
        Dim NewGraphics As System.Drawing.Graphics = Nothing
        Dim NewPen As Pen
        Dim NewRect As Rectangle
        Dim NewSize As New Size()
        Dim NewFile As FileStream
        Dim NewBitmap As Bitmap
        Dim NewImage As Image
        Dim myStringFormat As StringFormat
        Dim I, iLen As Integer
        Try
            If sFilenameIn = "" Then
                sFilename = sName
            Else
                sFilename = sFilenameIn
            End If
30:
            Using sEncoded As New FastString
40:
                With sEncoded
                    ' Each character is passed through EncodeCharacter and the results are
                    ' concatenated, so the file name is "Control_" plus the encoded text and the
                    ' same input always maps to the same file.
                    For I = 1 To sFilename.Length
50:
                        .Add(EncodeCharacter(sFilename.Substring(I - 1, 1)))
60:
                    Next
70:
                    sFilenameOut = "Control_" & .Value & ".jpg"
                    .Dispose()
80:
                End With
            End Using
90:
            sButtonsPath = GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Buttons" & GlobalData.Slash
100:
            iPath = sButtonsPath & sFilenameOut
240:
            ' An existing button of the same name is removed so the new image replaces it.
            If File.Exists(iPath) Then
250:
                File.Delete(iPath)
260:
            End If
120:
            NewSize.Height = 46
            NewSize.Width = 108
150:
            ' InStr is 1-based and only the first space is used, so the caption wraps onto at most
            ' two lines: "Front Door Lamp" gives I = 6, Substring(0, 5) = "Front" and Substring(6)
            ' = "Door Lamp".
            I = InStr(sName, " ")
170:
            If I > 0 Then
180:
                sNameout = sName.Substring(0, I - 1) & vbNewLine & sName.Substring(I)
190:
            Else
200:
                sNameout = sName
210:
            End If
            ' The 96x26 text box at (5,10) sits inside the 108x46 bitmap, leaving 7 pixels at the
            ' right and 10 at the bottom.
            NewRect = New Rectangle
            NewRect.Location = New System.Drawing.Point(5, 10)
            NewRect.Size = New Size(96, 26)
            myStringFormat = New StringFormat
            With myStringFormat
                .LineAlignment = StringAlignment.Center
                .Alignment = StringAlignment.Center
                ' With NoWrap, text breaks only at the inserted newline; anything wider than the
                ' box is clipped rather than wrapped.
                .FormatFlags = StringFormatFlags.NoWrap
            End With
            NewFile = New FileStream(sButtonsPath & "Button.jpg", FileMode.Open, FileAccess.Read)
            Using NewFile
                NewImage = System.Drawing.Image.FromStream(NewFile)
                Using NewImage
                    ' The Bitmap constructor scales the template to NewSize into a new image,
                    ' which is why the source image can be disposed straight after.
                    NewBitmap = New Bitmap(NewImage, NewSize)
                End Using
                Using NewBitmap
                    NewGraphics = System.Drawing.Graphics.FromImage(NewBitmap)
                    With NewGraphics
                        .DrawRectangle(Pens.Transparent, NewRect)
                        ' Alpha 0 makes the fill fully transparent, so the template shows through
                        ' and only the black text is added.
                        Using FillBrush As New SolidBrush(Color.FromArgb(0, Color.WhiteSmoke)), TextFont As New Font("Veranda", 10, FontStyle.Bold), TextBrush As New SolidBrush(Color.Black)
                            .FillRectangle(FillBrush, NewRect)
                            .DrawString(sNameout, TextFont, TextBrush, CType(NewRect, RectangleF), myStringFormat)
                        End Using
                    End With
                    SaveBitmap(NewBitmap, iPath)
270:
                    If NewGraphics IsNot Nothing Then
                        NewGraphics.Dispose()
                        NewGraphics = Nothing
                    End If
                    If NewBitmap IsNot Nothing Then
                        NewBitmap.Dispose()
                    End If
                End Using
                If NewFile IsNot Nothing Then
                    NewFile.Close()
                End If
                NewFile.Dispose()
            End Using
            NewRect = Nothing
            myStringFormat = Nothing
        Catch ex As Exception
320:
            ' The error is logged with the caption and file name; no button file is produced and
            ' the caller is not told.
            hsWritelog("dalraTo", "MakeControl " & sName & "," & sFilename & " : " & ex.Message.ToString)
            If NewGraphics IsNot Nothing Then
                NewGraphics.Dispose()
                NewGraphics = Nothing
            End If
330:
        End Try
    End Sub
    ''' <summary>
    ''' Scales sFileIn to 200x150 and draws sLabel in a band across the bottom 20 pixels, from y =
    ''' 130 to 150.
    ''' </summary>
    Public Sub MakeThumbnail(ByVal sFileIn As String, ByVal sFileOut As String, ByVal sLabel As String)
        Dim NewGraphics As System.Drawing.Graphics = Nothing
        Dim NewRect As New Rectangle
        Dim myStringFormat As New StringFormat
        Dim NewSize As Size
        Dim NewFile As FileStream
        Dim NewImage As Image = Nothing
        Dim NewBitmap As Bitmap
        Try
170:
            If File.Exists(sFileOut) Then
180:
                File.Delete(sFileOut)
190:
            End If
32:
            With NewSize
33:
                .Height = 150
34:
                .Width = 200
            End With
            NewRect.Location = New Point(0, 130)
            NewRect.Size = New Size(200, 20)
            With myStringFormat
                .LineAlignment = StringAlignment.Center
                .Alignment = StringAlignment.Center
                .FormatFlags = StringFormatFlags.NoWrap
            End With
            NewFile = New FileStream(sFileIn, FileMode.Open, FileAccess.Read)
            Using NewFile
31:
                NewImage = System.Drawing.Image.FromStream(NewFile)
35:
                ' Unlike the other routines, the source image is kept open here because it is
                ' drawn a second time below.
                NewBitmap = New Bitmap(NewImage, NewSize)
                Using NewBitmap
36:
                    NewGraphics = System.Drawing.Graphics.FromImage(NewBitmap)
                    With NewGraphics
37:
                        .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
38:
                        ' Redraws the whole source over the full 200x150 surface with bicubic
                        ' interpolation; the aspect ratio is not kept, so an 800x400 picture is
                        ' squeezed to 200x150.
                        .DrawImage(NewImage, New Rectangle(0, 0, 200, 150), New Rectangle(0, 0, NewImage.Width, NewImage.Height), GraphicsUnit.Pixel)
39:
                        .DrawRectangle(Pens.Transparent, NewRect)
                        ' Alpha 175 gives a mostly opaque light band behind the black label, so
                        ' the text stays readable over the photo.
                        Using FillBrush As New SolidBrush(Color.FromArgb(175, Color.WhiteSmoke)), TextFont As New Font("Veranda", 10, FontStyle.Bold), TextBrush As New SolidBrush(Color.Black)
40:
                            .FillRectangle(FillBrush, NewRect)
41:
                            .DrawString(sLabel, TextFont, TextBrush, CType(NewRect, RectangleF), myStringFormat)
                        End Using
                    End With
                    SaveBitmap(NewBitmap, sFileOut)
                    If NewGraphics IsNot Nothing Then
                        NewGraphics.Dispose()
                        NewGraphics = Nothing
                    End If
                    If NewBitmap IsNot Nothing Then
                        NewBitmap.Dispose()
                    End If
                End Using
                ' The source image is released only after all drawing on the thumbnail is done.
                NewImage.Dispose()
                NewImage = Nothing
                NewRect = Nothing
                myStringFormat = Nothing
                If NewFile IsNot Nothing Then
                    NewFile.Close()
                End If
                NewFile.Dispose()
            End Using
        Catch ex As Exception
240:
            hsWritelog("dalraTo", "MakeThumbnail " & sLabel & "," & sFileIn & "," & sFileOut & " : " & ex.Message.ToString)
            ' A failure after the source was loaded still reaches this path, so the image is
            ' released here too.
            If NewImage IsNot Nothing Then
                NewImage.Dispose()
                NewImage = Nothing
            End If
            If NewGraphics IsNot Nothing Then
                NewGraphics.Dispose()
                NewGraphics = Nothing
            End If
            NewRect = Nothing
            myStringFormat = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Writes the bitmap as JPEG whatever extension the path carries.
    ''' </summary>
    Private Sub SaveBitmap(ByVal NewBitmap As Bitmap, ByVal sFileout As String)
        NewBitmap.Save(sFileout, ImageFormat.Jpeg)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Draws sText top-left in a monospaced font on a 600x500 panel made from Blue_Blank.jpg and
    ''' returns the panel's web path.
    ''' </summary>
    Public Function MakeRunlist(sText As String) As String
        Dim NewGraphics As System.Drawing.Graphics = Nothing
        Dim NewPen As Pen
        Dim NewRect As New Rectangle
        Dim NewSize As New Size
        Dim NewFile As FileStream
        Dim NewBitmap As Bitmap
        Dim NewImage As Image
        Dim myStringFormat As New StringFormat
        Dim sFilenameIn As String
        Dim sPath As String
        Dim sFileOutA As String
        Dim sFileOutB As String
        Dim sFileout As String
        Dim sButtonsPath As String = GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Buttons" & GlobalData.Slash
30:
        sFilenameIn = sButtonsPath & "Blue_Blank.jpg"
40:
        ' The name uses the counter before it is advanced: with iRunList = 4 this call writes
        ' runlist4.jpg and the counter becomes 0, so five successive calls get five different
        ' files.
        sFileOutA = sButtonsPath & "runlist" & CStr(CInt(iRunList)) & ".jpg"
280:
        ' Turns the disk path into a web path by dropping the data path and HTML folder and using
        ' forward slashes. With Slash as "\", gDataPath &
        ' "\HTML\dalraTo\Buttons\runlist2.jpg" becomes
        ' "/dalraTo/Buttons/runlist2.jpg".
        sFileOutB = Replace(Replace(sFileOutA, GlobalData.gDataPath & GlobalData.Slash & "HTML", ""), "\", "/")
        Try
50:
            ' The counter advances before any drawing, so a call that fails still moves the
            ' rotation on.
            iRunList = (iRunList + 1) Mod 5
160:
            If File.Exists(sFileOutA) Then
170:
                File.Delete(sFileOutA)
180:
            End If
200:
            With NewSize
                .Height = 500
                .Width = 600
            End With
            NewRect.Location = New Point(5, 5)
            ' The 590x490 panel is inset 5 pixels on each side of the 600x500 bitmap.
            NewRect.Size = New Size(590, 490)
            With myStringFormat
                .LineAlignment = StringAlignment.Near
                .Alignment = StringAlignment.Near
                .FormatFlags = StringFormatFlags.NoWrap
            End With
            NewFile = New FileStream(sFilenameIn, FileMode.Open, FileAccess.Read)
            Using NewFile
190:
                NewImage = System.Drawing.Image.FromStream(NewFile)
                Using NewImage
                    NewBitmap = New Bitmap(NewImage, NewSize)
                End Using
                Using NewBitmap
191:
                    NewGraphics = System.Drawing.Graphics.FromImage(NewBitmap)
                    With NewGraphics
192:
                        .DrawRectangle(Pens.Transparent, NewRect)
                        ' Alpha 100 black partly darkens the background so the white text stands
                        ' out; Courier New gives every character the same width.
                        Using FillBrush As New SolidBrush(Color.FromArgb(100, Color.Black)), TextFont As New Font("Courier New", 10, FontStyle.Bold), TextBrush As New SolidBrush(Color.White)
193:
                            .FillRectangle(FillBrush, NewRect)
194:
                            .DrawString(sText, TextFont, TextBrush, CType(NewRect, RectangleF), myStringFormat)
                        End Using
                    End With
201:
                    SaveBitmap(NewBitmap, sFileOutA)
260:
                    If NewGraphics IsNot Nothing Then
                        NewGraphics.Dispose()
                        NewGraphics = Nothing
                    End If
                    If NewBitmap IsNot Nothing Then
                        NewBitmap.Dispose()
                    End If
                End Using
                NewRect = Nothing
                myStringFormat = Nothing
                ' Returning from inside the Using still disposes NewFile on the way out.
                Return sFileOutB
            End Using
        Catch ex As Exception
310:
            hsWritelogNoBlink("dalraTo", "MakeRunList : " & ex.Message.ToString)
            If NewGraphics IsNot Nothing Then
                NewGraphics.Dispose()
                NewGraphics = Nothing
            End If
            NewRect = Nothing
            myStringFormat = Nothing
            ' An empty string tells the caller that no image was produced.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Renders "List of Inhibits" and each entry of oCollection on a 200x300 panel, alternating
    ''' between two output files, and returns the web path of the one written.
    ''' </summary>
    Public Function MakeInhibitList(ByRef oCollection As List(Of String)) As String
        Dim NewGraphics As System.Drawing.Graphics = Nothing
        Dim NewPen As Pen
        Dim NewRect As New Rectangle
        Dim NewSize As Size
        Dim NewFile As FileStream
        Dim NewBitmap As Bitmap
        Dim NewImage As Image
        Dim myStringFormat As New StringFormat
        Dim sFilenameIn As String
        Dim sPath As String
        Dim sFileOutA As String
        Dim sFileOutB As String
        Dim sFileout As String
        Dim sLine As String = ""
        Dim dFiledatetime0 As DateTime
        Dim dFiledatetime1 As DateTime
        Dim sButtonsPath As String = GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Buttons" & GlobalData.Slash
30:
        sFilenameIn = sButtonsPath & "Blue_Blank.jpg"
40:
        sFileOutA = sButtonsPath & "inhibitlist0.jpg"
50:
        sFileOutB = sButtonsPath & "inhibitlist1.jpg"
        Try
60:
            ' A missing file gets a fixed early date, so it always counts as older than any file
            ' that exists.
            If File.Exists(sFileOutA) Then
                dFiledatetime0 = File.GetLastWriteTime(sFileOutA)
            Else
                dFiledatetime0 = New Date(1999, 12, 31)
            End If
61:
            If File.Exists(sFileOutB) Then
                dFiledatetime1 = File.GetLastWriteTime(sFileOutB)
            Else
                dFiledatetime1 = New Date(1999, 12, 31)
            End If
            ' The older of the two files is overwritten and the newer one is left intact; on a
            ' tie, including when neither exists, inhibitlist1.jpg is chosen. After that, calls
            ' alternate between the two files.
            If dFiledatetime0 < dFiledatetime1 Then
            Else
                sFileOutA = sFileOutB
            End If
350:
            ' The web path is taken from the chosen file before drawing and returned at the end,
            ' unless drawing fails.
            sLine = Replace(Replace(sFileOutA, GlobalData.gDataPath & GlobalData.Slash & "HTML", ""), "\", "/")
180:
            With NewSize
                .Height = 300
                .Width = 200
            End With
            Using sText As New FastString
210:
                sText.Add("List of Inhibits")
                sText.Add(vbNewLine)
                Dim sZone As String
250:
                ' The header is followed by one blank line, then one entry per line; an empty
                ' collection yields only the header, and lines beyond the 290-pixel box are
                ' clipped.
                For Each sZone In oCollection.ToArray
260:
                    sText.Add(vbNewLine)
270:
                    sText.Add(sZone)
280:
                Next
300:
                NewRect.Location = New Point(5, 5)
                NewRect.Size = New Size(190, 290)
                With myStringFormat
                    .LineAlignment = StringAlignment.Near
                    .Alignment = StringAlignment.Near
                    .FormatFlags = StringFormatFlags.NoWrap
                End With
                NewFile = New FileStream(sFilenameIn, FileMode.Open, FileAccess.Read)
                Using NewFile
171:
                    NewImage = System.Drawing.Image.FromStream(NewFile)
                    Using NewImage
                        NewBitmap = New Bitmap(NewImage, NewSize)
                    End Using
                    Using NewBitmap
172:
                        NewGraphics = System.Drawing.Graphics.FromImage(NewBitmap)
                        With NewGraphics
                            .DrawRectangle(Pens.Transparent, NewRect)
                            Using FillBrush As New SolidBrush(Color.FromArgb(100, Color.Black)), TextFont As New Font("Veranda", 11, FontStyle.Bold), TextBrush As New SolidBrush(Color.White)
                                .FillRectangle(FillBrush, NewRect)
                                .DrawString(sText.Value, TextFont, TextBrush, CType(NewRect, RectangleF), myStringFormat)
                            End Using
                        End With
320:
                        SaveBitmap(NewBitmap, sFileOutA)
                        If NewGraphics IsNot Nothing Then
                            NewGraphics.Dispose()
                            NewGraphics = Nothing
                        End If
                        If NewBitmap IsNot Nothing Then
                            NewBitmap.Dispose()
                        End If
                    End Using
                    NewRect = Nothing
                    myStringFormat = Nothing
                    If NewFile IsNot Nothing Then
                        NewFile.Close()
                    End If
                    NewFile.Dispose()
                End Using
                sText.Dispose()
            End Using
        Catch ex As Exception
370:
            hsWritelog("dalraTo", "MakeInhibitList : " & ex.Message.ToString)
            If NewGraphics IsNot Nothing Then
                NewGraphics.Dispose()
                NewGraphics = Nothing
            End If
            NewRect = Nothing
            myStringFormat = Nothing
            Return ""
        End Try
        ' Reached only when drawing succeeded; the catch has already returned an empty string
        ' otherwise.
        Return sLine
    End Function
    ''' <summary>
    ''' Returns iPixels * DpiX / 1440, using the DpiX of a Graphics created on a bitmap copy of
    ''' clock.gif; at 96 DPI, 1440 gives 96. If the image cannot be loaded or any step fails, the
    ''' result is 15.
    ''' </summary>
    Public Function TwipsToPixels(ByVal iPixels As Integer) As Single
        Try
            Using SrcImage As Image = Image.FromFile(GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "clock.gif"), SrcBitmap As New System.Drawing.Bitmap(SrcImage), gc As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(SrcBitmap)
                Dim sngTwips As Single = iPixels * gc.DpiX / 1440
                Return sngTwips
            End Using
        Catch ex As Exception
            Return 15
        End Try
    End Function
End Module
