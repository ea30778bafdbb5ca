Imports GALVOLOR.SprinklersSystem
Imports GALVOLOR.clsDBControl

Module MessageASP


    ''' <summary>
    ''' MessagePageAdd returns an empty string on its own errors, so the read time is stamped and
    ''' the cache flushed even when the page failed. This catch covers failures in those later
    ''' steps.
    ''' </summary>
    Public Function MessagePage(ByVal RequestObject) As String
        Try


            Dim AddPage As String
            Const SUB_NAME As String = "Sub MessagePage"  'Name this constant the same as the subroutine name
            Const SUB_REVISION As String = "40"  'update this with the line number next to each 'marker below

            '40  Build the page
            AddPage = MessagePageAdd(RequestObject)

            '50  Update real-time data read from the device
            RTData.rtsLastReadTime = Now

            '60  Flush the ini cache
            hs.FlushIniCache()

            Return AddPage
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "MessagePage", ex.Message)
            Return ""
        End Try
    End Function

    Public Function MessagePageAdd(ByVal oRequest) As String
        Const SUB_NAME As String = "Function MessagePageAdd"   'Name this constant the same as the subroutine name
        Const SUB_REVISION As String = "180"   'update this with the line number next to each 'marker below
        Try
            Using sPage As New FastString

                '20  Send the header
                sPage.Add("<html><head>")
                ' The excluded-header branch still emits a header, with empty title and fixed
                ' options.
                If excludeHeaderAndFooter = False Then
                    Using sHeader As New FastString
                        With sHeader
                            '50  Add the page title
                            .Add("Messages")
                            '60  Add the version
                            .Add(gDisplayVersion)
                            sPage.Add(HTMLIncludes.CustomHeader(.Value, gOnLoad, bca, "", styleSheet, "", "", "", "", "", "", oRequest))
                            .Dispose()
                        End With
                    End Using
                Else
                    sPage.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                End If

                '120   Set up Page and Table Formatting
                sPage.Add("<div><center><small>")
                sPage.Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                '140 Add the message lines
                sPage.Add(HTMLIncludes.FormatCell(MessageFile(), TABLEROWEVEN, "1", "Left"))

                ' Reached only if everything above succeeded, so gClearNotifyMessage is set to
                ' True only for a completed page.
                sPage.Add("</table>")
                '2370 set gClearNotifyMessage = true
                gClearNotifyMessage = True
                Return sPage.Value
            End Using
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "MessageASP", ex.Message)
            Return ""
        End Try
    End Function

    Private Function MessageFile() As String
        Try


            ' No trace object, an empty trace or any error all yield an empty string rather than
            ' an exception.
            If tsoTrace Is Nothing Then
                MessageFile = ""
            Else
                'Get tsoTrace contents
                Dim eventArray() As String, lineCount As Integer, sEvents As String
                ' The trace is read under its SyncRoot, so ReadAll cannot run at the same time as
                ' other code locking the same object.
                SyncLock tsoTrace.SyncRoot
                    sEvents = tsoTrace.ReadAll
                End SyncLock
                If sEvents = "" Then
                    MessageFile = ""
                    Exit Function
                End If
                ' Only CRLF breaks lines; text joined by a bare LF stays in one element.
                eventArray = Split(sEvents, vbCrLf)
                'Add table borders and formatting
                lineCount = eventArray.Length - 1
                Using sPage As New FastString
                    'Filter lines and create message lines for display
                    With sPage
                        For i As Integer = 0 To lineCount
                            'Ignore lines that have length 3 or less
                            'Ignore lines that do not begin with "true" 
                            If (eventArray(i).Length > 3) Then
                                ' The length check above guarantees four characters for
                                ' Substring(0, 4). The match ignores case, so "True" and "TRUE"
                                ' both pass.
                                If (eventArray(i).Substring(0, 4).ToLower = "true") Then

                                    'Parse and add to message string.
                                    'i.e. Remove boilerplate text from front of event line
                                    .Add(Replace(Mid(eventArray(i), 6), "| dalraTo |", "|"))
                                    .Add("<br>")
                                End If
                            End If
                        Next
                        sEvents = .Value
                        .Dispose()
                    End With
                End Using
                Return sEvents
            End If
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "MessageFile", ex.Message)
            Return ""
        End Try
    End Function

End Module
