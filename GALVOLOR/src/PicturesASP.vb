''' <summary>
''' Builds a stand-alone HTML page that shows one picture from the Pictures folder above a Close
''' button. PicturesPage turns the '^' in the stored file name back into '.' and passes the result
''' to Pictures. Pictures uses the text before the first dot, HTML-encoded, as the window title and
''' the full name, also encoded, as the image source. Any exception is logged and gives an empty
''' string.
''' </summary>
Module PicturesASP
	Private sSort As String
	Private bAscending As Boolean
	Public Function PicturesPage(ByVal RequestObject As Object, ByVal sFile As String) As String
		Return Pictures(Replace(sFile, "^", "."), RequestObject)
		Exit Function
	End Function
	Public Function Pictures(ByVal sFile As String, ByVal oRequest As Object) As String
		Try

			Using _StringBuilder As New FastString
				Dim sHTML As String

				' InStr is 1-based, so "Front_Lawns.jpg" gives 12 and Substring(0, 11) yields
				' "Front_Lawns". A name without a dot is used whole.
				Dim index As Integer = InStr(sFile, ".")
				Dim sName As String
				If index > 0 Then
					sName = sFile.Substring(0, index - 1)
				Else
					sName = sFile
				End If

				With _StringBuilder
					.Add("<html><head>")
					.Add("<title>")
					.Add(System.Net.WebUtility.HtmlEncode(sName))
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					.Add("</title><link rel=" & Chr(34) & "stylesheet" & Chr(34) & " " & "type=" & Chr(34) & "text/css" & Chr(34) & " " & "href=" & Chr(34) & "/" & styleSheet & " " & Chr(34) & ">")
					.Add("<meta HTTP-EQUIV=" & Chr(34) & "EXPIRES" & Chr(34) & " CONTENT=" & Chr(34) & "0" & Chr(34) & ">" & "<meta HTTP-EQUIV=" & Chr(34) & "Pragma" & Chr(34) & " CONTENT=" & Chr(34) & "no-cache" & Chr(34) & ">")
					' The page background takes the shared bca color, and the stylesheet link
					' above uses the shared styleSheet path.
					.Add("</head><body " & " style=" & Chr(34) & " background-color: " & bca & "; " & Chr(34) & ">")
					.Add("<div><center><img src='/")
					.Add("dalraTo")
					.Add("/Pictures/")
					.Add(System.Net.WebUtility.HtmlEncode(sFile))
					.Add("'>")

					.Add("<br>")
					.Add("<img alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>")
					.Add("<br>")

					' The page has no navigation of its own; its only control closes the popup
					' window.
					.Add("<form><input type='button' name='Close' value='Close' onclick='javascript:window.close();'>")
					.Add("</form></center></div></body></html>")

					sHTML = .Value
				End With
				Return sHTML

			End Using
		Catch ex As Exception
			hsWritelogEx("dalraTo", "PicturesASP", ex.Message)
			Return ""
		End Try

	End Function
End Module
