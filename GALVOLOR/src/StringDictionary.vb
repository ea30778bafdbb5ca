''' <summary>
''' Exposes DictionaryBase's inner table as a string-to-string map. Item's setter adds or replaces a
''' key, while Add throws on a key already present. Remove ignores a missing key, ContainsKey checks
''' keys only, and ClearAll empties the table. Callers that share an instance across threads can
''' lock on SyncRoot.
''' </summary>
Public Class StringDictionary
    Inherits System.Collections.DictionaryBase

    Default Public Property Item(ByVal key As String) As String
        Get
            Return CStr(Dictionary(key))
        End Get
        Set(ByVal Value As String)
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

    Public Sub Add(ByVal key As String, ByVal value As String)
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
