' Helpers for the xAP link: host-name lookup, creating the folders for a file path, and a queue
' that holds outgoing messages until gXAPReady is set, then hands them to oxAP.SendXap in arrival
' order.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Module xapGlobal
    Private XapSendCollection As New Queue(Of xapQueuedMessage)
    Public Function GetThisComputerName() As String
        Try
            GetThisComputerName = Dns.GetHostName
        Catch ex As Exception
            GetThisComputerName = "Debian"
        End Try

    End Function


    Sub SendXapBuffered(sTarget As String, sClass As String, sSection As String, sData As String, Optional sSubaddress As String = "", Optional sUIDIn As String = "")
        Try
            Dim i As Integer
            Dim mymsg As xapQueuedMessage
            Dim m As xapQueuedMessage
            Dim sUID As String

            If sUIDIn = "" Then
                sUID = gXapUID
            Else
                sUID = sUIDIn
            End If
            mymsg = New xapQueuedMessage
            With mymsg
                .MsgTarget = sTarget
                .MsgClass = sClass
                .MsgSection = sSection
                .MsgData = sData
                .MsgUID = sUID
                .MsgSubAddress = sSubaddress
            End With
            XapSendCollection.Enqueue(mymsg)
            ' While gXAPReady is False, messages only pile up; the next call made while it is True
            ' sends the whole backlog first.
            If gXAPReady Then
                ' Each message leaves the queue only after it has been sent.
                Do While XapSendCollection.Count > 0
                    ' Peek comes before Dequeue, so if SendXap throws, the message stays at the
                    ' head and is retried on the next call.
                    m = XapSendCollection.Peek
                    oxAP.SendXap(m.MsgTarget, m.MsgClass, m.MsgSection, m.MsgData, m.MsgSubAddress, m.MsgUID)
                    XapSendCollection.Dequeue()
                    m = Nothing
                Loop
                mymsg = Nothing
            End If


        Catch ex As Exception
            hsWritelogNoBlinkEx("dalraTo", "SendXapBuffered  " & sData, ex.Message)
        End Try

    End Sub
    'Create folders for the path you pass in

    Public Sub CreateFolders(ByVal s As String)
        Dim sCaller As String = ""
        Try
            Dim fil As String
            ' Everything before the last Slash is the folder; CreateDirectory also creates any
            ' missing parent folders.
            fil = s.Substring(0, s.LastIndexOf(Slash))
            Directory.CreateDirectory(fil)
        Catch ex As Exception
            hsWritelogEx("dalraTo", " CreateFolders " & s & " " & sCaller, ex.Message)
        End Try
    End Sub

End Module
