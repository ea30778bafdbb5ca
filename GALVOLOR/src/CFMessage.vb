''' <summary>
''' One block of text received from a CommandFusion (iViewer) client, queued by ReadSocket and
''' taken apart by ProcessMessages. The reply goes back to the client by its ID; the sender's IP
''' and the receive time are passed in but nothing reads them.
''' </summary>
Public Class CFMessage
    Public MsgString As String
    Public clientID As Long

    Public Sub New(ByVal sMsg As String, ByVal lClientID As Long, ByVal sIP As String, ByVal dReceived As Date)
        MsgString = sMsg
        clientID = lClientID
    End Sub
End Class
