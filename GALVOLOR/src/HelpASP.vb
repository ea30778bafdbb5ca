' Serves the plugin's help content to web pages. ReadHelp loads semicolon-separated context-help
' lines from a text file into the shared, case-insensitive HelpDictionary. hPage (reached through
' HelpPage) reads a readme HTML file, replaces its title and wraps its body section in a custom
' header and a table. AddPopupHelp appends the popup JavaScript include to a caller's FastString.
' Every routine logs exceptions instead of throwing them, and w_error only records how far each
' routine got.
Imports System.IO
Imports System.Text.Encoding
Imports System.Text
Module HelpASP
   Private Const gAppName As String = GlobalData.PLUGIN_NAME
   ''' <summary>
   ''' Appends one script tag that loads the popup-help library from the web server; the caller must
   ''' still emit the buffer into the page.
   ''' </summary>
   Public Sub AddPopupHelp(ByRef fs As FastString)
      Const sSUB As String = "AddPopupHelp"
      Dim w_error As Integer

      Try
         w_error = 20

         'Add OverLibrary JavaScript 
         fs.Add("<script type=""text/javascript"" src=""/dalraTo/OverLib/overlib.js""><!-- overLIB (c) Erik Bosrup --></script>")
      Catch ex As Exception
         w_error = 1290
         hsWritelogEx(gAppName, sSUB, ex.Message)

      End Try
   End Sub


   Public Sub ReadHelp()
      Const sSUB As String = "ReadHelp"
      Dim w_error As Integer
      Try
         w_error = 20

         Dim T() As String
         Dim i As Int16
         Dim ThisLine, HelpFile, Key, msg As String
         Dim fThis As StreamReader
         Dim SUBDash(8) As Int16

         ' A fresh dictionary is made on each call, so a reload drops earlier entries. Keys
         ' compare ignoring case under the current culture, so "Save" and "save" are one key.
         GlobalData.HelpDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

         w_error = 30

         HelpFile = gDataPath & Slash & "Bin" & Slash & gAppName & Slash & "contextHelp.txt"

         w_error = 40

         For i = 0 To 8
            w_error = 50
            SUBDash(i) = -1

            w_error = 60

         Next

         w_error = 250

         ' If the file is missing, the dictionary stays empty and only a log line is written.
         If File.Exists(HelpFile) Then
            w_error = 260
            fThis = New StreamReader(HelpFile)
            w_error = 270
            Using fThis

            Do Until (fThis.EndOfStream)
               w_error = 280
               ThisLine = fThis.ReadLine
               w_error = 290
               ' A line needs exactly three fields: "a;Btn;Click here" gives Key "Btn" and msg
               ' "Click here", and the first field is ignored. A message that contains ";" makes
               ' four fields, so the line is logged and skipped.
               T = Split(ThisLine, ";")
               w_error = 300
               If T.Length - 1 <> 2 Then
                  w_error = 310
                  hsWritelog(gAppName, "Context Help Line is not of correct format:" & ThisLine)
                  w_error = 320
               Else
                  w_error = 330
                  Key = T(1)
                  w_error = 340
                  msg = T(2)
                  w_error = 350
                  ' With duplicate keys, the first line read wins and later ones are silently
                  ' dropped.
                  If Not HelpDictionary.ContainsKey(Key) Then
                     w_error = 360
                     HelpDictionary.Add(Key, msg)
                     w_error = 370
                  End If
                  w_error = 380
               End If

               w_error = 390

            Loop
            End Using
            w_error = 400

         Else
            w_error = 410
            hsWritelog(gAppName, "Context Help File not present in " & HelpFile)
            w_error = 420

         End If

      Catch ex As Exception
            w_error = 440
            hsWritelogEx(gAppName, sSUB, ex.Message)

      End Try
   End Sub

   Public Function HelpPage(ByVal RequestObject As Object) As String
      Return hPage(RequestObject)
   End Function

   Public Function hPage(ByVal oRequest As Object) As String
      Const sub_name As String = "HelpASP"
      Dim w_error As Integer
      Dim UTF As New UTF8Encoding()
      Dim location As Integer
      Try
         w_error = 20

         Dim sBody, sBodyStart, ErrStartKey, IncPath, ImageName, FilePath, sTitle As String

         Dim fs As FastString = New FastString()

         Using fs
            w_error = 30
            fs.Add("Help")
            w_error = 40
            fs.Add(gDisplayVersion)
            sTitle = fs.Value

            w_error = 50
            ' The rendered page header is kept so it can be spliced in later, just before the
            ' readme's body section.
            sBodyStart = CustomHeader(sTitle, "", bca, "x", styleSheet, "", "", "", "", "", "", oRequest)
            fs.Dispose()
            w_error = 60
         End Using
         w_error = 70
         ImageName = "dalraTo_Readme_files"
         w_error = 80

         IncPath = "/Help/dalraTo/dalraTo_Readme_files"


         w_error = 90
         FilePath = gDataPath & Slash & "HTML" & Slash & "Help" & Slash & gAppName & Slash & "dalraTo_Readme.htm"

         w_error = 100
         ErrStartKey = gDataPath & Slash & "HTML" & Slash & "Links.htm"


         w_error = 110
         Dim sr As StreamReader

         If File.Exists(FilePath) Then

            w_error = 120
            ' The readme is decoded as ASCII.
            sr = New StreamReader(FilePath, ASCII)
            Using sr
               sBody = sr.ReadToEnd
            End Using
            w_error = 130
            Const BodyKey As String = "<div class=Section1>"
            w_error = 140
            Const TitleKey As String = "<title>Overview</title>"
            w_error = 150
            ' InStr is 1-based and Substring is 0-based. If the key starts at position 10,
            ' Substring(0, 9) copies the 9 characters before it. location becomes 10 + 23 = 33,
            ' the first character after the 23-character key.
            Dim startpos As Integer = InStr(sBody, TitleKey)
            Dim sb As FastString = New FastString
            Using sb
               w_error = 160
               If startpos > 0 Then
                  w_error = 170
                  sb.Add(sBody.Substring(0, startpos - 1))
                  w_error = 180
                  sb.Add("<Title>")
                  w_error = 190
                  sb.Add(StripHTML(sTitle))
                  w_error = 200
                  sb.Add("</Title>")
                  w_error = 210
                  location = startpos + TitleKey.Length
                  w_error = 220
               Else
                  w_error = 230
                  ' With no Overview title, copying starts at the first character and no
                  ' replacement title is written.
                  location = 1
                  w_error = 240
               End If
               w_error = 250
               Dim lastpos As Integer = InStr(location, sBody, BodyKey)
               w_error = 260
               If lastpos > 0 Then
                  w_error = 270
                  ' Copies from after the title up to, but not including, the Section1 div. This
                  ' keeps the rest of the head and the opening body tag.
                  sb.Add(sBody.Substring(location - 1, lastpos - location))
                  w_error = 280
                  sb.Add(sBodyStart)
                  w_error = 290
                  sb.Add("<Table width = '" & gTableWidth & "'>")
                  w_error = 300
                  ' The search for "</body>" starts at location, not at lastpos.
                  Dim bodyend As Integer = InStr(location, sBody, "</body>")
                  w_error = 310
                  If bodyend > 0 Then
                     w_error = 320
                     ' The Section1 content up to "</body>" goes inside the table, which is closed
                     ' before the closing tags are appended.
                     sb.Add(sBody.Substring(lastpos - 1, bodyend - lastpos))
                     w_error = 330
                     sb.Add("</table>")
                     w_error = 340
                     sb.Add(sBody.Substring(bodyend - 1))
                     w_error = 350
                  Else
                     w_error = 360
                     ' Without "</body>", everything from the Section1 div to the end is appended
                     ' as is.
                     sb.Add(sBody.Substring(lastpos - 1))
                     w_error = 370
                  End If
                  w_error = 380
               Else
                  w_error = 390
                  ' Without the Section1 marker, no header or table is inserted and the rest of
                  ' the file passes through.
                  sb.Add(sBody.Substring(location - 1))
                  w_error = 400
               End If
               w_error = 410

               ' Case-sensitively points image references at the web folder, then turns every "?"
               ' in the whole page into a space.
               sBody = Replace(Replace(sb.Value, ImageName, IncPath, , , CompareMethod.Binary), "?", " ")
               sb.Dispose()
            End Using
            Return sBody

         Else
            w_error = 430
            Return "<HTML><BODY><H1>Help Files Not Available</H1></BODY><HTML>"
         End If

      Catch ex As Exception
         w_error = 480
         hsWritelogEx(gAppName, sub_name, ex.Message)
         ' On any exception the caller gets an empty page.
         Return ""
      End Try

   End Function
End Module
