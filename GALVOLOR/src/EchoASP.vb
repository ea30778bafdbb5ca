''' <summary>
''' Builds the raw IO log page. EchoPage gets the HTML from echo_data and then flushes the ini cache
''' of GlobalData.hs. echo_data first handles a posted Clear Log request, then writes the header, a
''' table of open ports from OpenPorts, and the contents of GlobalData.tsoEcho. The page posts back
''' to itself, so the button it renders drives the ClearLog check on the next request.
''' </summary>
Module EchoASP
    Public Function EchoPage(ByVal RequestObject) As String

        Dim sHTML As String
        Try


            sHTML = echo_data(RequestObject)
            ' echo_data catches its own exceptions and returns "", so this flush still runs when
            ' page building fails.
            GlobalData.hs.FlushIniCache()

            EchoPage = sHTML



        Catch ex As Exception
            Common.hsWritelog("dalraTo", "EchoPage")
            EchoPage = ""
        End Try

    End Function

    Function echo_data(ByVal oRequest) As String
        Dim sHTML As String

        Try

            ' The form field name matches the submit button rendered below, so a non-empty value
            ' means the button was pressed. Clearing runs before the log is read, so the page
            ' already shows the cleared state.
            Dim tAction As String = Common.hsForm(oRequest, "ClearLog")
            If tAction <> "" Then
                ' With no echo log object there is nothing to clear, and the request is ignored.
                If GlobalData.tsoEcho Is Nothing Then
                    'don't do anything
                Else
                    GlobalData.tsoEcho.Clear()
                    Common.EchoText("Log Cleared")
                End If
            End If


            Using AllWhizbangHTML As New FastString
                AllWhizbangHTML.Add("<html><head>")
                ' There are three header choices. HS3 uses the sprinkler link header. Otherwise
                ' the page gets either a full header titled "Raw IO Log" plus the display version,
                ' or, when header and footer are excluded, a bare header with an empty title.
                If GlobalData.HS3 = True Then
                    AllWhizbangHTML.Add(Headers.AddSprinklerLinks(oRequest))
                Else
                    If Not GlobalData.excludeHeaderAndFooter Then
                        Using tSB2 As New FastString
                            With tSB2
                                .Add("Raw IO Log")
                                .Add(GlobalData.gDisplayVersion)
                                AllWhizbangHTML.Add(HTMLIncludes.CustomHeader(.Value, GlobalData.gOnLoad, GlobalData.bca, "", GlobalData.styleSheet, "", "", "", "", "", "", oRequest))
                                .Dispose()
                            End With
                        End Using
                    Else
                        AllWhizbangHTML.Add(HTMLIncludes.CustomHeader("", GlobalData.gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                    End If
                End If

                AllWhizbangHTML.Add("<div><center><small>")

                ' The form has no action attribute, so the browser posts back to the same page
                ' URL, which is how the Clear Log button reaches the check at the top.
                AllWhizbangHTML.Add("<form name='control' method='post'>")

                AllWhizbangHTML.Add("<table><tr><td>")
                AllWhizbangHTML.Add(HTMLIncludes.FormatCell("<input type='submit' value='Clear Log' name='ClearLog'>", GlobalData.TABLEHEADER, "1", "Center"))
                AllWhizbangHTML.Add("</td></tr><tr>")

                ' This inner table is nested in the outer one opened above. Its first row lists
                ' the open ports and its second holds the log text.
                AllWhizbangHTML.Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
                AllWhizbangHTML.Add(HTMLIncludes.FormatCell(OpenPorts(), GlobalData.TABLEROWODD, "1", "Left"))

                If GlobalData.tsoEcho Is Nothing Then
                    sHTML = "No serial communications"
                Else
                    sHTML = GlobalData.tsoEcho.ReadAll
                End If

                AllWhizbangHTML.Add("</tr><tr>")

                ' The log text uses platform newlines; replacing them with <br> puts each logged
                ' line on its own line in HTML.
                AllWhizbangHTML.Add(HTMLIncludes.FormatCell(Replace(sHTML, vbNewLine, "<br>"), GlobalData.TABLEROWEVEN, "1", "Left"))

                AllWhizbangHTML.Add("</tr></table>")

                AllWhizbangHTML.Add("</table></form>")
                sHTML = AllWhizbangHTML.Value
                AllWhizbangHTML.Dispose()
            End Using

            echo_data = sHTML

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "EchoASP", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Adds one line per open connection, each ending in &lt;br&gt;, in a fixed order: programming,
    ''' wireless, Crestron, X10, UPB, each Rain8Net master, each EtherRain master, then W800. It
    ''' returns "No open serial ports" when no line was added.
    ''' </summary>
    Private Function OpenPorts() As String
        Dim sPorts As String
        Using tPorts As New FastString
            With tPorts
                If GlobalData.gRain8ProgrammingPortOpened = True Then
                    .Add("Programming Port opened on " & GlobalData.gRain8ProgrammingPort & "<br>")
                End If
                If GlobalData.gRain8RFPortOpened = True Then
                    .Add("Rain8 Wireless Port opened on " & GlobalData.gRain8RFPort & "<br>")
                End If
                If GlobalData.gCrestronPortOpened = True Then
                    .Add("Rain8 Crestron Port opened on " & GlobalData.gCrestronPort & "<br>")
                End If
                If GlobalData.gRain8X10PortOpened = True Then
                    Dim s As String
                    ' Unless the X10 interface is XAP, the location is IP:port when an IP is set
                    ' and the port alone otherwise. With XAP, it is the XAP target address.
                    If RTData.rtiX10InterfaceOption <> RTData.rtiX10_INTERFACE_XAP Then
                        If GlobalData.gRain8X10IP <> "" Then
                            s = GlobalData.gRain8X10IP & ":" & GlobalData.gRain8X10Port
                        Else
                            s = GlobalData.gRain8X10Port
                        End If
                    Else
                        s = RTData.rtsX10XapTargetAddress
                    End If
                    .Add("Rain8 X10 Port opened on " & s & "<br>")
                End If

                If GlobalData.gRain8UPBPortOpened = True Then
                    Dim s As String
                    ' Driver 0 uses IP:port or the port alone, the same rule as X10. Any other
                    ' driver value shows the XAP address.
                    If GlobalData.gRain8UPBDriver = 0 Then
                        If GlobalData.gRain8UPBIP <> "" Then
                            s = GlobalData.gRain8UPBIP & ":" & GlobalData.gRain8UPBPort
                        Else
                            s = GlobalData.gRain8UPBPort
                        End If
                    Else
                        s = GlobalData.gRain8UPBXapAddress
                    End If
                    .Add("Rain8 UPB Port opened on " & s & "<br>")
                End If


                'Changes for Rain8Net
                For i As Int16 = 0 To RTData.rtiRain8NetMasterUbound
                    ' A master is listed only if it has a configured port and an open connection.
                    ' For example, an empty gRain8IP(1) with gRain8Port(1) set to COM3 yields
                    ' "Rain8 Net(1) opened on COM3".
                    If GlobalData.gRain8Port(i) <> "" Then
                        If RTData.rtoRain8Net(i).Rain8NetPortIsOpen = True Then
                            Dim s As String
                            If GlobalData.gRain8Driver(i) = 0 Then
                                If GlobalData.gRain8IP(i) <> "" Then
                                    s = GlobalData.gRain8IP(i) & ":" & GlobalData.gRain8Port(i)
                                Else
                                    s = GlobalData.gRain8Port(i)
                                End If
                            Else
                                s = GlobalData.gRain8XapAddress(i)
                            End If
                            .Add("Rain8 Net(" & i & ") opened on " & s & "<br>")
                        End If
                    End If
                Next

                ' EtherRain always shows IP:port, with no port-only or XAP form.
                For i As Int16 = 0 To RTData.rtiEtherRainMasterUbound
                    If GlobalData.gEtherPort(i) <> "" Then
                        If RTData.rtoEtherRain(i).EtherRainPortIsOpen = True Then
                            Dim s As String
                            s = GlobalData.gEtherIP(i) & ":" & GlobalData.gEtherPort(i)
                            .Add("EtherRain(" & i & ") opened on " & s & "<br>")
                        End If
                    End If
                Next

                If GlobalData.gW800PortOpened = True Then
                    Dim s As String
                    If GlobalData.gW800IP <> "" Then
                        s = GlobalData.gW800IP & ":" & GlobalData.gW800Port
                    Else
                        s = GlobalData.gW800Port
                    End If
                    .Add("W800 RF Port opened on " & s & "<br>")
                End If

                sPorts = .Value
                If sPorts = "" Then
                    sPorts = "No open serial ports"
                Else
                    sPorts = .Value
                End If
                .Dispose()
            End With
        End Using
        Return sPorts
    End Function
End Module
