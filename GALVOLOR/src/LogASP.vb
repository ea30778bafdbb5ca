Option Explicit On


Module LogASP
    ''' <summary>
    ''' Current sort key for the log table, kept at module level so it survives between requests; it
    ''' starts as Nothing, which compares equal to "", so the first header click always sets
    ''' ascending order.
    ''' </summary>
    Dim sSort As String
    ''' <summary>
    ''' Sort direction paired with sSort; it flips only when the same header is posted twice in a
    ''' row.
    ''' </summary>
    Dim bAscending As Boolean

    ''' <summary>
    ''' Wraps LogASP so callers get a string and never an exception; on failure the message is
    ''' logged and an empty page is returned.
    ''' </summary>
    Public Function LogPage(ByVal RequestObject As Object) As String
        Dim iState As Integer

        Try
            iState = 40
            LogPage = LogASP(RequestObject)
        Catch ex As Exception
            iState = 60
            Common.hsWritelogEx("dalraTo", "LogPage", ex.Message)

            iState = 70
            LogPage = ""
        End Try
    End Function


    ''' <summary>
    ''' Builds the whole log page in one buffer: header, form and table opening, the admin buttons,
    ''' then the sort state worked out from the posted fields, then the log rows from
    ''' Database.LogFile. It returns "" if any step throws.
    ''' </summary>
    Public Function LogASP(ByRef oRequest As Object) As String
        Dim sOut As String
        Dim iState As Integer


        Try
            Using sbOut As New FastString

                iState = 20
                sbOut.Add("<html><head>")

                iState = 30
                ' In HS3 mode the sprinkler links replace the custom header; otherwise the header
                ' is either the full titled one or the stripped one, chosen by
                ' excludeHeaderAndFooter.
                If GlobalData.HS3 Then
                    '   HS3 add css and java here
                    sbOut.Add(Headers.AddSprinklerLinks(oRequest))
                    iState = 201
                Else
                    If Not GlobalData.excludeHeaderAndFooter Then
                        ' The title is "Control Log" followed directly by the display version,
                        ' built in its own buffer and passed as the header's first argument.
                        Using sb As New FastString
                            With sb
                                iState = 50
                                .Add("Control Log")

                                iState = 60
                                .Add(GlobalData.gDisplayVersion)

                                iState = 70
                                sbOut.Add(HTMLIncludes.CustomHeader(.Value, GlobalData.gOnLoad, GlobalData.bca, "", GlobalData.styleSheet, "", "", "", "", "", "", oRequest))
                                .Dispose()

                                iState = 80
                            End With
                        End Using

                        iState = 90
                    Else
                        '   exculde header and footer
                        iState = 100
                        sbOut.Add(HTMLIncludes.CustomHeader("", GlobalData.gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                        iState = 110
                    End If
                End If

                iState = 120
                sbOut.Add("<div><center><small>")


                iState = 130
                sbOut.Add("<form name='control' method='post'>")

                iState = 140
                sbOut.Add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")


                iState = 150
                ' Header cells go into the same row that the table opening just started, ahead of
                ' the log rows.
                AddSelect(sbOut)

                '   for IS3 clicking on the titles of table will sort the items, add a field we will sort on 
                '   set us so we will sort by the time
                iState = 160
                ' Each header button posts a field under its own name, and a non-empty value means
                ' it was clicked. For example, with sSort already "ID", posting Time again sets
                ' bAscending to Not bAscending; after a Valve sort, posting Time resets it to
                ' ascending.
                If Not Common.hsForm(oRequest, "Time") = "" Then
                    iState = 170

                    If sSort = "ID" Then
                        iState = 180
                        bAscending = Not bAscending

                        iState = 190
                    Else
                        iState = 200
                        bAscending = True

                        iState = 210
                    End If

                    iState = 220
                    sSort = "ID"

                    iState = 230
                End If

                iState = 240
                ' The checks run Time, then Valve, then Status, so if several are posted in one
                ' request the last matching one sets the final sSort.
                If Not Common.hsForm(oRequest, "Valve") = "" Then
                    iState = 250

                    If sSort = "Device,ID" Then
                        iState = 260
                        bAscending = Not bAscending

                        iState = 270
                    Else
                        iState = 280
                        bAscending = True

                        iState = 290
                    End If


                    iState = 300
                    sSort = "Device,ID"

                    iState = 310
                End If

                iState = 320
                iState = 330

                iState = 340

                iState = 350

                iState = 360

                iState = 370

                iState = 380
                ' Sorting by status uses ID as the secondary key, as the Valve branch does with
                ' Device.
                If Not Common.hsForm(oRequest, "Status") = "" Then
                    iState = 390

                    If sSort = "Status,ID" Then
                        iState = 400
                        bAscending = Not bAscending

                        iState = 410
                    Else
                        iState = 420
                        bAscending = True

                        iState = 430
                    End If

                    iState = 440
                    sSort = "Status,ID"

                    iState = 450
                End If

                iState = 460
                ' The ClearLog and LogDate form values are passed through unchanged, along with
                ' the module's current sort key and direction.
                sbOut.Add(Database.LogFile(Common.hsForm(oRequest, "ClearLog"), Common.hsForm(oRequest, "LogDate"), sSort, bAscending))

                iState = 470
                sbOut.Add("</tr></table>")


                iState = 480
                sbOut.Add("</form>")

                iState = 490
                ' The text is copied out before the buffer is disposed, so the return value does
                ' not depend on the disposed object.
                sOut = sbOut.Value
                sbOut.Dispose()
            End Using

            LogASP = sOut
        Catch ex As Exception
            iState = 520
            Common.hsWritelogEx("dalraTo", "LogASP", ex.Message)
            LogASP = ""
        End Try
    End Function


    ''' <summary>
    ''' Appends the Clear Log and Log Since controls as two header cells, each spanning two columns.
    ''' Their names match the ClearLog and LogDate fields that LogASP reads back.
    ''' </summary>
    Private Sub AddSelect(ByRef fs As FastString)
        Dim iState As Integer

        Try
            iState = 20
            With fs

                ' Guests get no header cells here, so they cannot post ClearLog or a LogDate from
                ' this page's form.
                If GlobalData.gGuest = False Then
                    iState = 30
                    .Add(HTMLIncludes.FormatCell("<input type='submit' value='Clear Log' name='ClearLog'>", GlobalData.TABLEHEADER, "2", "Center"))

                    iState = 40
                    .Add(HTMLIncludes.FormatCell("<input type='submit' value='Log Since' name='LogSince'>&nbsp;<input type='text' size='20' value='' name='LogDate'>", GlobalData.TABLEHEADER, "2", "Center"))
                End If

                iState = 50
            End With

        Catch ex As Exception
            ' Errors here are logged and swallowed, so the page still renders without the buttons.
            iState = 70
            Common.hsWritelogEx("dalraTo", "AddSelect", ex.Message)
        End Try
    End Sub

End Module
