''' <summary>
''' Holds a Busy flag and a fixed SyncRoot lock object; neither member locks anything itself.
''' </summary>
Public Class Sync
    Private o As Boolean
    Private ReadOnly oSync As New Object
    Public ReadOnly Property SyncRoot() As Object
        Get
            Return oSync
        End Get
    End Property
    Public Property Busy As Boolean
        Get
            Return o
        End Get
        Set(ByVal value As Boolean)
            o = value
        End Set
    End Property
End Class
