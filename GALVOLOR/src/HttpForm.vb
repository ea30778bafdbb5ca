''' <summary>
''' The fields of a decoded multipart/form-data post, in the order they were sent. A repeated
''' name appears once per part.
''' </summary>
Public Class HttpForm
    Public ReadOnly Fields As New List(Of KeyValuePair(Of String, String))
End Class
