Friend Class FastString
    Implements System.IDisposable
    Private oString As New Text.StringBuilder
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' A Static local in an instance method is kept per instance, so a second Dispose does
        ' nothing.
        Static bDisposed As Boolean = False
        If bDisposed Then
        Else
            bDisposed = True
            ' After this, Add, Value and Reset_Renamed fail because the buffer is gone.
            oString = Nothing
        End If
    End Sub
    Sub Reset_Renamed()
        'Reset the string buffer to nothing
        If oString.Length > 0 Then
            oString.Remove(0, oString.Length)
        End If
    End Sub
    Public ReadOnly Property Value() As String
        Get
            'Return the string in the buffer
            Value = oString.ToString
        End Get
    End Property
    Public Sub Add(ByVal strValue As String)
        'Append the strValue to the end of the buffer
        oString.Append(strValue)
    End Sub

End Class
