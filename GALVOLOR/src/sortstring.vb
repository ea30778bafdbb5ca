''' <summary>
''' Carries four strings, Area, Day, Start and Finish, through read/write properties with no
''' validation or conversion. Each property stores and returns its field unchanged, and the class
''' itself builds nothing from them.
''' </summary>
Public Class SortString
    ' This class holds the string that the sort description will
    ' be built off of
    Private sArea As String
    Private sDay As String
    Private sStart As String
    Private sFinish As String
    Public Property Area() As String
        Get
            Area = sArea
        End Get
        Set(ByVal Value As String)
            sArea = Value
        End Set
    End Property
    Public Property Day() As String
        Get
            Day = sDay
        End Get
        Set(ByVal Value As String)
            sDay = Value
        End Set
    End Property
    Public Property Start() As String
        Get
            Start = sStart
        End Get
        Set(ByVal Value As String)
            sStart = Value
        End Set
    End Property
    Public Property Finish() As String
        Get
            Finish = sFinish
        End Get
        Set(ByVal Value As String)
            sFinish = Value
        End Set
    End Property
End Class
