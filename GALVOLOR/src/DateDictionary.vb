''' <summary>
''' Wraps DictionaryBase's inner table as a string-keyed map of dates. Item's setter adds or
''' overwrites a key, while Add throws on a key already present and stores its string argument
''' unchanged. Item's getter runs CDate on whatever is stored, so string entries are parsed each
''' time they are read.
''' </summary>
Public Class DateDictionary
    Inherits System.Collections.DictionaryBase

    Default Public Property Item(ByVal key As String) As Date
        Get
            Return CDate(Dictionary(key))
        End Get
        Set(ByVal Value As Date)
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
