''' <summary>
''' Maps string keys to X10Queue objects in DictionaryBase's inner table. Add and Item accept only
''' X10Queue, so the DirectCast on read matches what was stored. Item's setter adds or replaces
''' while Add throws on a duplicate key, and reading a missing key returns Nothing.
''' </summary>
Public Class X10Dictionary
    Inherits System.Collections.DictionaryBase

    Default Public Property Item(ByVal key As String) As X10Queue
        Get
            Return DirectCast(Dictionary(key), X10Queue)
        End Get
        Set(ByVal Value As X10Queue)
            Dictionary(key) = Value
        End Set
    End Property

    ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return Dictionary.Keys
        End Get
    End Property

    ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return Dictionary.Values
        End Get
    End Property

    ReadOnly Property SyncRoot() As Object
        Get
            Return Dictionary.SyncRoot()
        End Get
    End Property

    Public Sub Add(ByVal key As String, ByVal value As X10Queue)
        Dictionary.Add(key, value)
    End Sub

    Public Function ContainsKey(ByVal key As String) As Boolean
        Return Dictionary.Contains(key)
    End Function

    Public Sub Remove(ByVal key As String)
        Dictionary.Remove(key)
    End Sub

    Public Sub ClearAll()
        Dictionary.Clear()
    End Sub
End Class
