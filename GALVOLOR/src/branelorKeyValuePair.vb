' Holds one string key and one string value, set through the constructor or the properties; ProgId
' gives it a COM name.
Imports System.Runtime.InteropServices

<ProgId("branelorKeyValuePair_NET.branelorKeyValuePair")> _
Public Class branelorKeyValuePair
    ''' <summary>
    ''' Leaves both fields Nothing until the properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal key As String, ByVal value As String)
        sKey = key
        sValue = value
    End Sub
    Public Property Key() As String
        Get
            Return sKey
        End Get
        Set(ByVal value As String)
            sKey = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return sValue
        End Get
        Set(ByVal value As String)
            sValue = value
        End Set
    End Property
    Private sKey As String
    Private sValue As String
End Class
